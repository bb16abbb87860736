UPDATE STU_HoiDongBaoVeTruong SET ID_sv = @ID_sv, So_quyet_dinh = @So_quyet_dinh, Ngay_bao_ve = @Ngay_bao_ve WHERE ID_hoi_dong_bao_ve_truong = @ID_hoi_dong_bao_ve_truong AND Loai = @Loai;
