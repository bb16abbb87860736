SELECT d.ID_mon, MAX(t.TBCMH) AS TBCHP, ct.So_hoc_trinh AS He_so FROM MARK_Diem d
JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon AND IFNULL(ct.Khong_tinh_TBCHT, 0) = 0
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc
WHERE d.ID_sv = @ID_sv GROUP BY d.ID_diem, d.ID_mon, ct.So_hoc_trinh ORDER BY d.ID_mon;
