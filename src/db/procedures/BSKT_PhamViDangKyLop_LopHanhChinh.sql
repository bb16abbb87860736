SELECT l.ID_lop, l.Ten_lop, l.ID_he, l.Khoa_hoc, l.ID_chuyen_nganh, l.ID_dt FROM STU_Lop l
WHERE (@ID_he = 0 OR l.ID_he = @ID_he) AND (@Khoa_hoc = 0 OR l.Khoa_hoc = @Khoa_hoc) AND (@ID_dt = 0 OR l.ID_dt = @ID_dt)
  AND EXISTS (SELECT 1 FROM BSKT_PhamViDangKyLop pv JOIN BSKT_Lop bl ON bl.ID_lop_bskt = pv.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = bl.ID_mon_bskt
              WHERE pv.ID_lop = l.ID_lop AND m.ID_dot_tuyen = @ID_dot_tuyen) = (@Da_phan_bo = 1)
ORDER BY l.Ten_lop;
