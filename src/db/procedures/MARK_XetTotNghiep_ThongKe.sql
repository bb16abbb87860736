WITH s AS (SELECT sv.ID_sv, l.ID_lop, l.Ten_lop, l.ID_khoa, l.ID_he, x.ID_sv AS Xet, IFNULL(x.Dat_tot_nghiep, 0) AS Dat
           FROM STU_HoSoSinhVien sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
           LEFT JOIN MARK_XetTotNghiep x ON x.ID_sv = sv.ID_sv AND (@Nam_hoc = '' OR x.Nam_hoc = @Nam_hoc) AND (@Lan_xet = 0 OR x.Lan_xet = @Lan_xet)
           WHERE (@ID_he = 0 OR l.ID_he = @ID_he) AND (@Khoa_hoc = 0 OR l.Khoa_hoc = @Khoa_hoc)),
c AS (SELECT ID_lop, Ten_lop, ID_khoa, ID_he, COUNT(*) AS So_sv_lop, SUM(Xet IS NOT NULL AND Dat = 1) AS SL_TN_lop, SUM(Xet IS NOT NULL AND Dat = 0) AS SL_No_TN_lop
      FROM s GROUP BY ID_lop, Ten_lop, ID_khoa, ID_he)
SELECT c.*, 0.0 AS PT_TN_lop, 0.0 AS PT_No_TN_lop,
    (SELECT SUM(So_sv_lop) FROM c k WHERE k.ID_khoa = c.ID_khoa) AS So_sv_Khoa, (SELECT SUM(SL_TN_lop) FROM c k WHERE k.ID_khoa = c.ID_khoa) AS SL_TN_Khoa,
    (SELECT SUM(SL_No_TN_lop) FROM c k WHERE k.ID_khoa = c.ID_khoa) AS SL_No_TN_Khoa, 0.0 AS PT_TN_Khoa, 0.0 AS PT_No_TN_Khoa,
    (SELECT SUM(So_sv_lop) FROM c k WHERE k.ID_he = c.ID_he) AS So_sv_He, (SELECT SUM(SL_TN_lop) FROM c k WHERE k.ID_he = c.ID_he) AS SL_TN_He,
    (SELECT SUM(SL_No_TN_lop) FROM c k WHERE k.ID_he = c.ID_he) AS SL_No_TN_He, 0.0 AS PT_TN_He, 0.0 AS PT_No_TN_He
FROM c ORDER BY c.ID_khoa, c.Ten_lop;
