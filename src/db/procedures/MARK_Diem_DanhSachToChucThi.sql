SELECT d.ID_diem, d.ID_sv, d.ID_mon, d.Hoc_ky, d.Nam_hoc, t.ID_diem_thi, t.Lan_thi, t.Diem_thi, t.So_bao_danh, t.So_phach, NULL AS ID_diem_tp
FROM MARK_Diem d LEFT JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND d.ID_mon = @ID_mon AND (@Hoc_ky = 0 OR d.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR d.Nam_hoc = @Nam_hoc)
  AND ',' || REPLACE(@dsID_sv, ' ', '') || ',' LIKE '%,' || d.ID_sv || ',%'
ORDER BY d.ID_diem, t.Lan_thi;
