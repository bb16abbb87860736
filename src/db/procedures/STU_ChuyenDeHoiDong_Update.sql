UPDATE STU_ChuyenDeHoiDong SET ID_sv = @ID_sv, So_quyet_dinh = @So_quyet_dinh, Ngay_bao_ve = @Ngay_bao_ve WHERE ID_chuyen_de_hoi_dong = @ID_chuyen_de_hoi_dong AND Loai = @Loai;
