INSERT INTO STU_DanhSachHoiDongDeTaiChiTiet (ID_hoi_dong_de_tai, Ma_cb, Danh_gia) VALUES (@ID_hoi_dong_de_tai, @Ma_cb, @Danh_gia);
SELECT last_insert_rowid() AS ID_hoi_dong_de_tai_ct;
