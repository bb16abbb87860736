SELECT sk.ID, sk.ID_lop_bskt, sk.Thu AS thu, sk.Tiet AS tiet, sk.So_tiet FROM BSKT_SuKien sk
JOIN BSKT_DanhSachLop d ON d.ID_lop_bskt = sk.ID_lop_bskt JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt
WHERE d.ID_thi_sinh = @ID_thi_sinh AND sk.ID_lop_bskt <> @ID_lop_bskt AND IFNULL(d.Huy_dang_ky, 0) = 0 AND IFNULL(d.Rut_huy, 0) = 0
  AND sk.Thu = @Thu AND sk.Tiet <= @Tiet + @So_tiet - 1 AND sk.Tiet + sk.So_tiet - 1 >= @Tiet
  AND date(IFNULL(sk.Tu_ngay, l.Tu_ngay)) <= date(@Den_ngay) AND date(IFNULL(sk.Den_ngay, l.Den_ngay)) >= date(@Tu_ngay);
