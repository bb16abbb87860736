UPDATE MARK_Diem SET Hoc_ky = @Hoc_ky, Nam_hoc = @Nam_hoc WHERE ID_diem = @ID_diem;
DELETE FROM MARK_DiemThi WHERE ID_diem = @ID_diem AND Lan_thi = 1;
INSERT INTO MARK_DiemThi (ID_diem, Lan_thi, Diem_thi, TBCMH, Diem_so, Diem_chu, Hoc_ky_thi, Nam_hoc_thi)
SELECT ID_diem, 1, @Diem_thi, @Diem_thi, @Diem_so, @Diem_chu, @Hoc_ky, @Nam_hoc FROM MARK_Diem WHERE ID_diem = @ID_diem;
