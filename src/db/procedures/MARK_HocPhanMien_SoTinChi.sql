SELECT @ID_sv AS ID_sv, COUNT(*) AS So_mon_mien_hoc, IFNULL(SUM(ct.So_hoc_trinh), 0) AS So_hoc_trinh_mien_hoc
FROM Mark_HocPhanMien x JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_mon = x.ID_mon AND ct.ID_dt = @ID_dt
WHERE x.ID_sv = @ID_sv AND (@Ky_thu = 0 OR ct.Ky_thu <= @Ky_thu);
