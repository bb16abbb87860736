SELECT sk.ID, sk.ID_lop_bskt, l.Ten_lop_bskt, sk.Thu, sk.Tiet, sk.So_tiet, sk.Tu_tuan, sk.Den_tuan, sk.ID_phong, ph.So_phong, sk.ID_cb, gv.Ho_ten
FROM BSKT_SuKien sk JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
LEFT JOIN PLAN_PhongHoc ph ON ph.ID_phong = sk.ID_phong LEFT JOIN PLAN_GiaoVien gv ON gv.ID_cb = sk.ID_cb
WHERE m.ID_dot_tuyen = @ID_dot_tuyen AND ((@Theo_phong = 1 AND sk.ID_phong > 0) OR (@Theo_phong = 0 AND sk.ID_cb > 0))
ORDER BY CASE WHEN @Theo_phong = 1 THEN ph.So_phong ELSE gv.Ho_ten END, sk.Thu, sk.Tiet;
