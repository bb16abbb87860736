UPDATE STU_DanhSachHoiDongPhanBienChiTiet SET Ma_cb = @Ma_cb, Ho_ten = @Ho_ten, Chuc_danh = @Chuc_danh WHERE ID_hoi_dong_chi_tiet = @ID_hoi_dong_chi_tiet;
SELECT * FROM STU_DanhSachHoiDongPhanBienChiTiet WHERE ID_hoi_dong = (SELECT ID_hoi_dong FROM STU_DanhSachHoiDongPhanBienChiTiet WHERE ID_hoi_dong_chi_tiet = @ID_hoi_dong_chi_tiet) ORDER BY ID_hoi_dong_chi_tiet;
