INSERT INTO STU_DanhGiaDeCuong (ID_y_tuong_hoi_dong_de_cuong, Nguoi_danh_gia, Diem, Nhan_xet)
SELECT ID_y_tuong_hoi_dong_de_cuong, @Nguoi_danh_gia, @Diem, @Nhan_xet FROM STU_HoiDongDeCuong WHERE ID_y_tuong_hoi_dong_de_cuong = @ID_y_tuong_hoi_dong_de_cuong AND Loai = @Loai;
