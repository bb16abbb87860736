INSERT INTO STU_HoiDongThayDoiTenDeTaiChiTiet (ID_hoi_dong, Ma_cb, Ho_ten, Chuc_danh) VALUES (@ID_hoi_dong, @Ma_cb, @Ho_ten, @Chuc_danh);
