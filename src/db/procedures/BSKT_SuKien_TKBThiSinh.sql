SELECT sk.Thu AS thu, sk.Tiet AS tiet, sk.So_tiet, sk.ID_lop_bskt FROM BSKT_SuKien sk
JOIN BSKT_DanhSachLop d ON d.ID_lop_bskt = sk.ID_lop_bskt JOIN BSKT_Lop l ON l.ID_lop_bskt = sk.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
WHERE d.ID_thi_sinh = @ID_sv AND m.ID_dot_tuyen = @Ky_dang_ky AND IFNULL(d.Huy_dang_ky, 0) = 0 AND IFNULL(d.Rut_huy, 0) = 0
  AND (IFNULL(@ID_lop_tcs, '') = '' OR ',' || @ID_lop_tcs || ',' LIKE '%,' || sk.ID_lop_bskt || ',%');
