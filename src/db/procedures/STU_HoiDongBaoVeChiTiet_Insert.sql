INSERT INTO STU_HoiDongBaoVeChiTiet (ID_hd, Ma_cb, Ho_ten, Chuc_vu) VALUES (@ID_hd, @Ma_cb, @Ho_ten, @Chuc_vu);
SELECT last_insert_rowid() AS ID_hd_chi_tiet;
