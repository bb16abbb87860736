UPDATE STU_DanhGiaDeCuong SET Nguoi_danh_gia = @Nguoi_danh_gia, Diem = @Diem, Nhan_xet = @Nhan_xet
WHERE ID_hoi_dong_danh_gia_de_cuong = @ID_hoi_dong_danh_gia_de_cuong AND ID_y_tuong_hoi_dong_de_cuong IN (SELECT ID_y_tuong_hoi_dong_de_cuong FROM STU_HoiDongDeCuong WHERE Loai = @Loai);
