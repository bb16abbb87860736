INSERT INTO TS_ToChucThi (ID_mon_thi, Ngay_thi, Thoi_gian_lam_bai, ID_hinh_thuc_thi, Locked, Thoi_gian_thi_mon, Thoi_gian_lam_thu_tuc)
VALUES (@ID_mon_thi, @Ngay_thi, @Thoi_gian_lam_bai, @ID_hinh_thuc_thi, @Locked, @Thoi_gian_thi_mon, @Thoi_gian_lam_thu_tuc);
SELECT last_insert_rowid() AS ID_thi_TS;
