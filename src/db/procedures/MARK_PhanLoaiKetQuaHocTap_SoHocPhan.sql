SELECT r.Hoc_ky, r.Nam_hoc, COUNT(DISTINCT r.ID_mon) AS So_hoc_phan, SUM(r.So_tin_chi) AS So_tin_chi FROM BSKT_DangKyMon r JOIN STU_HoSoSinhVien sv ON sv.ID_sv = r.ID_sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE l.ID_he = @ID_he AND r.Nam_hoc = @Nam_hoc AND r.Hoc_ky = @Hoc_ky AND IFNULL(r.Ky_dang_ky, 0) = 0 GROUP BY r.Hoc_ky, r.Nam_hoc ORDER BY r.Hoc_ky;
