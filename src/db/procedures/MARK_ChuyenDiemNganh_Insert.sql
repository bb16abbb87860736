INSERT INTO MARK_ChuyenDiemNganh (ID_dt, ID_mon_chuyen, ID_mon_duoc_chuyen, ID_diem_chuyen) VALUES (@ID_dt, @ID_mon_chuyen, @ID_mon_duoc_chuyen, @ID_diem_chuyen);
