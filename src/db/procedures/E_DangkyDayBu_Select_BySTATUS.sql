SELECT d.*, '' AS Trang_thai, l.Ten_lop_bskt, gv.Ho_ten, ph.So_phong FROM E_DangkyDayBu d LEFT JOIN BSKT_Lop l ON l.ID_lop_bskt = d.ID_lop_bskt
LEFT JOIN PLAN_GiaoVien gv ON gv.ID_cb = d.ID_cb LEFT JOIN PLAN_PhongHoc ph ON ph.ID_phong = d.ID_phong
WHERE d.Hoc_ky = @Hoc_ky AND d.Nam_hoc = @Nam_hoc AND ((@Status = 0 AND IFNULL(d.Status, 0) = 0) OR (@Status > 0 AND d.Status > 0))
ORDER BY d.Ngay_day_bu, d.ID;
