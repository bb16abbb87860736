UPDATE BSKT_KeHoachMon SET ID_dot_tuyen = @ID_dot_tuyen, Nam_hoc = @Nam_hoc, ID_he = @ID_he, ID_chuyen_nganh = @ID_chuyen_nganh, ID_mon = @ID_mon,
    Ly_thuyet = @Ly_thuyet, Thuc_hanh = @Thuc_hanh, So_hoc_trinh = @So_hoc_trinh
WHERE ID_kh_mon = @ID_kh_mon;
