SELECT r.ID_lop_tc, r.ID_mon, m.Ky_hieu, m.Ten_mon, COUNT(*) AS So_sv,
    SUM(t.Diem_chu LIKE 'A%') AS SL_A, SUM(t.Diem_chu LIKE 'B%') AS SL_B, SUM(t.Diem_chu LIKE 'C%') AS SL_C,
    SUM(t.Diem_chu LIKE 'D%') AS SL_D, SUM(t.Diem_chu = 'F') AS SL_F,
    ROUND(100.0 * SUM(t.Diem_chu <> 'F') / COUNT(*), 2) AS Ty_le_dat, ROUND(AVG(t.Diem_thi), 2) AS TB_diem_thi
FROM BSKT_DangKyMon r JOIN MARK_MonHoc m ON m.ID_mon = r.ID_mon
JOIN MARK_Diem d ON d.ID_sv = r.ID_sv AND d.ID_mon = r.ID_mon
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = r.Hoc_ky AND t.Nam_hoc_thi = r.Nam_hoc AND IFNULL(t.Ky_phu_thi, 0) = IFNULL(r.Ky_dang_ky, 0)
WHERE CASE WHEN @ID_dot_thi > 0 THEN t.ID_dot_thi = @ID_dot_thi ELSE t.Lan_thi = 1 END
  AND (@Hoc_ky = 0 OR r.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR r.Nam_hoc = @Nam_hoc) AND (@Ky_dang_ky < 0 OR r.Ky_dang_ky = @Ky_dang_ky)
GROUP BY r.ID_lop_tc, r.ID_mon, m.Ky_hieu, m.Ten_mon ORDER BY r.ID_lop_tc;
