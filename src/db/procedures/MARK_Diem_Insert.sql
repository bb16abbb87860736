INSERT INTO MARK_Diem (ID_dv, ID_sv, ID_mon, ID_dt, ID_he, Hoc_ky, Nam_hoc, Tinh_tich_luy, Duyet, ThongTu_QuyChe)
VALUES (@ID_dv, @ID_sv, @ID_mon, @ID_dt, @ID_he, @Hoc_ky, @Nam_hoc, @Tinh_tich_luy, @Duyet, @ThongTu_QuyChe);
SELECT last_insert_rowid();
