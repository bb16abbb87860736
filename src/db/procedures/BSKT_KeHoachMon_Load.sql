SELECT kh.ID_kh_mon, kh.ID_dot_tuyen, kh.Nam_hoc, kh.ID_he, h.Ten_he, kh.ID_chuyen_nganh, cn.Chuyen_nganh, kh.ID_mon, mh.Ky_hieu, mh.Ten_mon, kh.Ly_thuyet, kh.Thuc_hanh,
    kh.So_hoc_trinh, kh.So_top, kh.So_lop_LT, kh.ID_cb, gv.Ma_cb, gv.Ho_ten, mh.ID_bm, bm.Bo_mon, kh.Thoi_gian, kh.ID_phong_hoc, ph.So_phong, kh.STT_Nhom, kh.Si_so, IFNULL(kh.Lock, 0) AS Lock
FROM BSKT_KeHoachMon kh LEFT JOIN dmMonHoc mh ON mh.ID_mon = kh.ID_mon LEFT JOIN dmBoMon bm ON bm.ID_bm = mh.ID_bm LEFT JOIN dmHe h ON h.ID_he = kh.ID_he
LEFT JOIN dmChuyenNganh cn ON cn.ID_chuyen_nganh = kh.ID_chuyen_nganh LEFT JOIN PLAN_GiaoVien gv ON gv.ID_cb = kh.ID_cb LEFT JOIN PLAN_PhongHoc ph ON ph.ID_phong = kh.ID_phong_hoc
WHERE (@ID_dot_tuyen = 0 OR kh.ID_dot_tuyen = @ID_dot_tuyen) AND (@Hoc_ky = 0 OR kh.Hoc_ky = @Hoc_ky) AND (@Nam_hoc IS NULL OR kh.Nam_hoc = @Nam_hoc)
  AND (@ID_he = 0 OR kh.ID_he = @ID_he) AND (@ID_bm = 0 OR mh.ID_bm = @ID_bm) AND (@ID_mon = 0 OR kh.ID_mon = @ID_mon) AND (@Khong_thi = 0 OR mh.Khong_to_chuc_thi = 1)
ORDER BY mh.Ten_mon, kh.ID_kh_mon;
