SELECT d.ID_sv, d.ID_mon, MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so
FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc
WHERE ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' GROUP BY d.ID_sv, d.ID_mon ORDER BY d.ID_sv, d.ID_mon;
