SELECT CASE WHEN @Muc = 'lop' THEN l.ID_lop END AS ID_lop, CASE WHEN @Muc <> 'he' THEN l.ID_khoa END AS ID_khoa, CASE WHEN @Muc = 'he' THEN l.ID_he END AS ID_he,
    x.ID_xep_loai AS ID_xep_hang, COUNT(*) AS So_sv_xh
FROM MARK_XetTotNghiep x JOIN STU_HoSoSinhVien sv ON sv.ID_sv = x.ID_sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE x.Dat_tot_nghiep = 1 AND (@ID_he = 0 OR l.ID_he = @ID_he) AND (@Khoa_hoc = 0 OR l.Khoa_hoc = @Khoa_hoc)
  AND (@Nam_hoc = '' OR x.Nam_hoc = @Nam_hoc) AND (@Lan_xet = 0 OR x.Lan_xet = @Lan_xet)
GROUP BY 1, 2, 3, 4 ORDER BY 1, 2, 3, 4;
