INSERT INTO STU_DanhSachHoiDongDeCuongChiTiet (ID_hoi_dong, Ma_cb, Ho_ten, Chuc_danh) VALUES (@ID_hoi_dong, @Ma_cb, @Ho_ten, @Chuc_danh);
SELECT last_insert_rowid() AS ID_hoi_dong_chi_tiet;
