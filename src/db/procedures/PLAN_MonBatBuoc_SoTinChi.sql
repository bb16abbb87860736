SELECT @ID_sv AS ID_sv, COUNT(*) AS So_mon_bat_buoc, IFNULL(SUM(ct.So_hoc_trinh), 0) AS So_hoc_trinh_bat_buoc, IFNULL(SUM(ct.So_hoc_trinh), 0) AS So_hoc_trinh_bat_buoc_max,
    IFNULL(SUM(CASE WHEN b.TBCMH >= 4 THEN ct.So_hoc_trinh END), 0) AS So_hoc_trinh_dat,
    IFNULL(SUM(CASE WHEN x.ID_mon IS NOT NULL THEN ct.So_hoc_trinh END), 0) AS So_hoc_trinh_mien_hoc, COUNT(x.ID_mon) AS So_mon_mien_hoc
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct LEFT JOIN (SELECT d.ID_sv, d.ID_mon, MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so, MAX(t.Diem_chu) AS Diem_chu FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv GROUP BY d.ID_sv, d.ID_mon) b ON b.ID_mon = ct.ID_mon LEFT JOIN Mark_HocPhanMien x ON x.ID_sv = @ID_sv AND x.ID_mon = ct.ID_mon
WHERE ct.ID_dt = @ID_dt AND IFNULL(ct.Tu_chon, 0) = 0 AND IFNULL(ct.Khong_tinh_TBCHT, 0) = 0 AND (@Ky_thu = 0 OR ct.Ky_thu <= @Ky_thu);
