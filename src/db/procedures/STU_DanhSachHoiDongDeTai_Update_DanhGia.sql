UPDATE STU_DanhSachHoiDongDeTai SET Danh_gia = @Danh_gia WHERE ID_hoi_dong_de_tai = @ID_hoi_dong_de_tai;
