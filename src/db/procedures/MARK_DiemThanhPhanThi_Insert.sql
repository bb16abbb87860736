INSERT INTO MARK_DiemThanhPhanThi (ID_diem_thi, ID_thanh_phan_thi, Lan_thi, Diem, Ly_do, Locked, Locked_kt)
VALUES (@ID_diem_thi, @ID_thanh_phan_thi, @Lan_thi_tp, @Diem, @Ly_do, @Locked, @Locked_kt);
SELECT last_insert_rowid();
