UPDATE STU_HoiDongDeCuong SET ID_sv = @ID_sv, So_quyet_dinh = @So_quyet_dinh, Ngay_bao_ve = @Ngay_bao_ve WHERE ID_y_tuong_hoi_dong_de_cuong = @ID_y_tuong_hoi_dong_de_cuong AND Loai = @Loai;
