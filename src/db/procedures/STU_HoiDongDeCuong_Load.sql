SELECT * FROM STU_HoiDongDeCuong WHERE ID_y_tuong_hoi_dong_de_cuong = @ID_y_tuong_hoi_dong_de_cuong AND Loai = @Loai;
