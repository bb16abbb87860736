INSERT INTO BSKT_KeHoachMon (ID_dot_tuyen, Nam_hoc, ID_he, ID_chuyen_nganh, ID_mon, Ly_thuyet, Thuc_hanh, So_hoc_trinh)
VALUES (@ID_dot_tuyen, @Nam_hoc, @ID_he, @ID_chuyen_nganh, @ID_mon, @Ly_thuyet, @Thuc_hanh, @So_hoc_trinh);
