INSERT INTO BSKT_Mon (ID_dot_tuyen, ID_mon, Ky_hieu_lop, So_tin_chi, Ly_thuyet, Thuc_hanh, Bai_tap, Bai_tap_lon, He_so, So_tien, Kien_thuc, Locked)
VALUES (@ID_dot_tuyen, @ID_mon, @Ky_hieu_lop, @So_tin_chi, @Ly_thuyet, @Thuc_hanh, @Bai_tap, @Bai_tap_lon, @He_so, @So_tien, @Kien_thuc, @Locked);
SELECT last_insert_rowid();
