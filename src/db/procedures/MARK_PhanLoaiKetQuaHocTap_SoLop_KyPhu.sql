SELECT COUNT(DISTINCT d.ID_lop_tc) AS So_lop FROM BSKT_DangKyMon d JOIN STU_HoSoSinhVien s ON s.ID_sv = d.ID_sv JOIN STU_Lop l ON l.ID_lop = s.ID_lop
WHERE l.ID_he = @ID_he AND d.Nam_hoc = @Nam_hoc AND d.Hoc_ky = @Hoc_ky AND IFNULL(d.Ky_dang_ky, 0) <> 0;
