SELECT l.ID_lop_bskt, l.Ten_lop_bskt, l.Tu_ngay, l.Den_ngay, (SELECT COUNT(*) FROM BSKT_DanhSachLop d WHERE d.ID_lop_bskt = l.ID_lop_bskt) AS Si_so
FROM BSKT_Lop l WHERE l.ID_mon_bskt = @ID_mon_bskt AND IFNULL(l.Huy_lop, 0) = 0 AND l.Den_ngay <= @Ngay_thi ORDER BY l.STT_lop;
