UPDATE STU_DanhSachHoiDongDeTaiChiTiet SET Danh_gia = @Danh_gia WHERE ID_hoi_dong_de_tai_ct = @ID_hoi_dong_de_tai_ct;
