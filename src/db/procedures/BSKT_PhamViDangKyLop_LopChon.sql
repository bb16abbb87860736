SELECT bl.ID_lop_bskt, bl.Ten_lop_bskt, bl.ID_mon_bskt FROM BSKT_Lop bl JOIN BSKT_Mon m ON m.ID_mon_bskt = bl.ID_mon_bskt
WHERE m.ID_dot_tuyen = @ID_dot_tuyen AND NOT EXISTS (SELECT 1 FROM BSKT_PhamViDangKyLop pv WHERE pv.ID_lop_bskt = bl.ID_lop_bskt AND pv.ID_lop = @ID_lop)
ORDER BY bl.Ten_lop_bskt;
