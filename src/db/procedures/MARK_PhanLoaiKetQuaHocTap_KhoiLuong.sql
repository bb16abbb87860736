SELECT k.Hoc_ky, CASE WHEN IFNULL(k.Ky_dang_ky, 0) <> 0 THEN 1 ELSE 0 END AS Ky_phu, COUNT(DISTINCT k.ID_sv) AS So_SV FROM MARK_TongHopDiemKy k JOIN STU_HoSoSinhVien s ON s.ID_sv = k.ID_sv JOIN STU_Lop l ON l.ID_lop = s.ID_lop
WHERE l.ID_he = @ID_he AND k.Nam_hoc = @Nam_hoc GROUP BY k.Hoc_ky, CASE WHEN IFNULL(k.Ky_dang_ky, 0) <> 0 THEN 1 ELSE 0 END ORDER BY k.Hoc_ky, 2;
