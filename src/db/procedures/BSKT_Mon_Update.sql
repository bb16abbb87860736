UPDATE BSKT_Mon SET ID_dot_tuyen = @ID_dot_tuyen, ID_mon = @ID_mon, Ky_hieu_lop = @Ky_hieu_lop, So_tin_chi = @So_tin_chi, Ly_thuyet = @Ly_thuyet, Thuc_hanh = @Thuc_hanh,
    Bai_tap = @Bai_tap, Bai_tap_lon = @Bai_tap_lon, He_so = @He_so, So_tien = @So_tien, Kien_thuc = @Kien_thuc, Locked = @Locked
WHERE ID_mon_bskt = @ID_mon_bskt;
