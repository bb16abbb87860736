SELECT d.ID_diem AS ID_diem_main, t.ID_diem_thi AS ID_diem, t.Lan_thi, IFNULL(t.Hoc_ky_thi, d.Hoc_ky) AS Hoc_ky, IFNULL(t.Nam_hoc_thi, d.Nam_hoc) AS Nam_hoc, t.Diem_thi, IFNULL(t.Locked, 0) AS Locked
FROM MARK_Diem d LEFT JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem
WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND (@ID_dv = '' OR d.ID_dv = @ID_dv) ORDER BY t.Lan_thi;
