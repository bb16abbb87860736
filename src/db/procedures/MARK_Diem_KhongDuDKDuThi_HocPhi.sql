SELECT DISTINCT d.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, l.Ten_lop FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
JOIN BSKT_DangKyMon r ON r.ID_sv = d.ID_sv AND r.ID_mon = IFNULL(NULLIF(@ID_mon_tc, 0), @ID_mon) AND r.Hoc_ky = @Hoc_ky AND r.Nam_hoc = @Nam_hoc AND (@ID_lop_tc = 0 OR r.ID_lop_tc = @ID_lop_tc)
WHERE d.ID_mon = @ID_mon AND d.Hoc_ky = @Hoc_ky AND d.Nam_hoc = @Nam_hoc AND IFNULL(r.No_hoc_phi, 0) = 1 AND @Lan_thi >= 0 ORDER BY sv.Ma_sv;
