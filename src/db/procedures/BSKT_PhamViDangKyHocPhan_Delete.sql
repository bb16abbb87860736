DELETE FROM BSKT_PhamViDangKyHocPhan WHERE ID_mon = @ID_mon AND ID_lop = @ID_lop;
