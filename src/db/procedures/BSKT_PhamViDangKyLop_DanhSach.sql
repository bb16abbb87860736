SELECT pv.ID_lop_bskt, bl.Ten_lop_bskt, bl.ID_mon_bskt, pv.ID_lop, l.Ten_lop FROM BSKT_PhamViDangKyLop pv
JOIN BSKT_Lop bl ON bl.ID_lop_bskt = pv.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = bl.ID_mon_bskt JOIN STU_Lop l ON l.ID_lop = pv.ID_lop
WHERE m.ID_dot_tuyen = @ID_dot_tuyen AND (@ID_dt = 0 OR l.ID_dt = @ID_dt) AND (@ID_lop = 0 OR pv.ID_lop = @ID_lop)
  AND (@ID_lop_bskts IS NULL OR ',' || @ID_lop_bskts || ',' LIKE '%,' || pv.ID_lop_bskt || ',%')
  AND (@ID_mon_bskts IS NULL OR ',' || @ID_mon_bskts || ',' LIKE '%,' || bl.ID_mon_bskt || ',%')
ORDER BY l.Ten_lop, bl.Ten_lop_bskt;
