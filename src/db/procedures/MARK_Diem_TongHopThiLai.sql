SELECT d.ID_mon, m.Ky_hieu, m.Ten_mon, COUNT(DISTINCT d.ID_sv) AS So_sinh_vien
FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Lan_thi = 1
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' AND (@Hoc_ky = 0 OR d.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR d.Nam_hoc = @Nam_hoc) AND t.TBCMH < 4
GROUP BY d.ID_mon ORDER BY m.Ky_hieu;
