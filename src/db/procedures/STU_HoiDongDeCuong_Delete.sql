DELETE FROM STU_DanhGiaDeCuong WHERE ID_y_tuong_hoi_dong_de_cuong IN (SELECT ID_y_tuong_hoi_dong_de_cuong FROM STU_HoiDongDeCuong WHERE ID_y_tuong_hoi_dong_de_cuong = @ID_y_tuong_hoi_dong_de_cuong AND Loai = @Loai);
DELETE FROM STU_HoiDongDeCuong WHERE ID_y_tuong_hoi_dong_de_cuong = @ID_y_tuong_hoi_dong_de_cuong AND Loai = @Loai;
