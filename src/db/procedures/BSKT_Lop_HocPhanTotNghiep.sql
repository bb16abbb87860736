SELECT l.ID_lop_bskt, l.Ten_lop_bskt, m.ID_mon_bskt, m.ID_mon FROM BSKT_Lop l JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
WHERE m.ID_dot_tuyen = @Ky_dang_ky AND m.Kien_thuc = @Kien_thuc ORDER BY l.Ten_lop_bskt;
