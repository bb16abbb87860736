SELECT COUNT(*) AS So_HP, IFNULL(SUM(IFNULL(m.Ly_thuyet, 0) + IFNULL(m.Thuc_hanh, 0) + IFNULL(m.Bai_tap, 0) + IFNULL(m.Bai_tap_lon, 0)), 0) AS TongSo_Tiet
FROM MARK_MonHoc m WHERE m.ID_mon IN (SELECT d.ID_mon FROM BSKT_DangKyMon d JOIN STU_HoSoSinhVien s ON s.ID_sv = d.ID_sv JOIN STU_Lop l ON l.ID_lop = s.ID_lop
WHERE l.ID_he = @ID_he AND d.Nam_hoc = @Nam_hoc AND d.Hoc_ky = @Hoc_ky AND IFNULL(d.Ky_dang_ky, 0) <> 0);
