DELETE FROM BSKT_PhamViDangKyLop WHERE ID_lop_bskt = @ID_lop_bskt AND ID_lop = @ID_lop;
