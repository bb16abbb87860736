INSERT INTO BSKT_PhamViDangKyLop (ID_lop_bskt, ID_lop) SELECT @ID_lop_bskt, @ID_lop
WHERE NOT EXISTS (SELECT 1 FROM BSKT_PhamViDangKyLop WHERE ID_lop_bskt = @ID_lop_bskt AND ID_lop = @ID_lop);
