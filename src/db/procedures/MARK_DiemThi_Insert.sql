INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Hoc_ky_thi, Nam_hoc_thi, Ky_phu_thi, Diem_thi, TBCMH, Diem_chu, Diem_so, Ghi_chu, Ghi_chu_thi, Locked, Locked_kt)
VALUES (@ID_diem, @Lan_thi, @Hoc_ky_thi, @Nam_hoc_thi, @Ky_phu_thi, @Diem_thi, @TBCMH, @Diem_chu, @Diem_so, @Ghi_chu, @Ghi_chu_thi, @Locked, @Locked_kt);
SELECT last_insert_rowid();
