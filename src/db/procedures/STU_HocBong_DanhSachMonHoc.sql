SELECT DISTINCT d.ID_mon, m.Ky_hieu, m.Ten_mon
FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc
WHERE ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' ORDER BY m.Ky_hieu;
