SELECT sk.ID, sk.ID_lop_bskt, IFNULL(l.ID_lop_lt, 0) AS ID_lop_lt, sk.Thu, sk.Tiet, sk.So_tiet, sk.ID_phong, ph.So_phong, m.ID_mon, IFNULL(sk.ID_cb, '') AS ID_cb, gv.Ma_cb, gv.Ho_ten,
    sk.Tu_tuan, sk.Den_tuan, sk.Tu_ngay, sk.Den_ngay, sk.Tu_nam, sk.Den_nam, l.Ten_lop_bskt, IFNULL(sk.Da_xep_lich, 0) AS Da_xep_lich, IFNULL(l.ID_chuyen_nganhs, '') AS ID_chuyen_nganhs
FROM BSKT_SuKien sk JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
LEFT JOIN PLAN_PhongHoc ph ON ph.ID_phong = sk.ID_phong LEFT JOIN PLAN_GiaoVien gv ON gv.ID_cb = sk.ID_cb
WHERE m.ID_dot_tuyen = @ID_dot_tuyen AND (@Tu_tuan = 0 OR ((IFNULL(sk.Tu_nam, @Tu_nam), sk.Tu_tuan) <= (@Den_nam, @Den_tuan) AND (IFNULL(sk.Den_nam, @Den_nam), sk.Den_tuan) >= (@Tu_nam, @Tu_tuan)))
ORDER BY sk.ID_lop_bskt, sk.Tu_tuan, sk.Thu, sk.Tiet;
