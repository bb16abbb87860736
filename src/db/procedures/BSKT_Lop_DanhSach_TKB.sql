SELECT l.ID_lop_bskt, l.ID_lop_bskt AS ID_lop_tc, IFNULL(l.ID_lop_lt, 0) AS ID_lop_lt, l.Ky_hieu_lop, l.Ky_hieu_lop AS Ky_hieu_lop_tc, mh.Ky_hieu, mh.Ten_mon,
    l.ID_mon_bskt, l.ID_mon_bskt AS ID_mon_tc, m.ID_mon, l.So_sv_min, l.So_sv_max, m.So_tin_chi, l.So_tiet_tuan, m.Ly_thuyet, m.Thuc_hanh, m.Bai_tap, m.Bai_tap_lon,
    l.STT_lop, IFNULL(l.STT_lop_lt, 0) AS STT_lop_lt, l.Tu_ngay, l.Den_ngay, l.Tu_tuan, l.Den_tuan, l.ID_phong, ph.So_phong AS Ten_phong, IFNULL(l.ID_cb, '') AS ID_cb, gv.Ho_ten,
    d.ID_he, h.Ten_he, 0 AS Khoa_hoc, bm.ID_khoa, k.Ten_khoa, cn.ID_nganh, n.Ten_nganh, IFNULL(l.ID_chuyen_nganh, 0) AS ID_chuyen_nganh, cn.Chuyen_nganh, mh.ID_bm, bm.Bo_mon,
    l.Ten_lop_bskt, l.Ten_lop_bskt AS Ten_lop_hp, IFNULL(l.Huy_lop, 0) AS Huy_lop, l.Ly_do, IFNULL(l.ID_chuyen_nganhs, '') AS ID_chuyen_nganhs, IFNULL(l.He_so, m.He_so) AS He_so, l.Ca_hoc,
    CASE l.Ca_hoc WHEN 0 THEN 'Sáng' WHEN 1 THEN 'Chiều' WHEN 2 THEN 'Tối' END AS Ten_ca, '' AS Nhom_dang_ky, IFNULL(l.ID_chuyen_nganhs, '') AS Lop_dang_ky,
    (SELECT COUNT(*) FROM BSKT_DanhSachLop ds WHERE ds.ID_lop_bskt = l.ID_lop_bskt AND IFNULL(ds.Huy_dang_ky, 0) = 0) AS Si_so,
    (SELECT IFNULL(SUM(sk.So_tiet), 0) FROM BSKT_SuKien sk WHERE sk.ID_lop_bskt = l.ID_lop_bskt AND sk.Da_xep_lich = 1) AS So_tiet_da_xep
FROM BSKT_Lop l JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt LEFT JOIN dmMonHoc mh ON mh.ID_mon = m.ID_mon LEFT JOIN dmBoMon bm ON bm.ID_bm = mh.ID_bm
LEFT JOIN dmKhoa k ON k.ID_khoa = bm.ID_khoa LEFT JOIN TS_DotTuyenSinh d ON d.ID_dot_tuyen = m.ID_dot_tuyen LEFT JOIN dmHe h ON h.ID_he = d.ID_he
LEFT JOIN dmChuyenNganh cn ON cn.ID_chuyen_nganh = l.ID_chuyen_nganh LEFT JOIN dmNganh n ON n.ID_nganh = cn.ID_nganh
LEFT JOIN PLAN_PhongHoc ph ON ph.ID_phong = l.ID_phong LEFT JOIN PLAN_GiaoVien gv ON gv.ID_cb = l.ID_cb
WHERE m.ID_dot_tuyen = @ID_dot_tuyen AND (@Ca_huy = 1 OR IFNULL(l.Huy_lop, 0) = 0) AND (@Tu_tuan = 0 OR (@Tu_nam = 0 AND l.Tu_tuan <= @Den_tuan AND l.Den_tuan >= @Tu_tuan)
    OR (@Tu_nam > 0 AND (IFNULL(CAST(strftime('%Y', l.Tu_ngay) AS INT), @Tu_nam), l.Tu_tuan) <= (@Den_nam, @Den_tuan)
        AND (IFNULL(CAST(strftime('%Y', l.Den_ngay) AS INT), @Den_nam), l.Den_tuan) >= (@Tu_nam, @Tu_tuan)))
ORDER BY l.ID_lop_bskt;
