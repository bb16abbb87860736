INSERT INTO BSKT_PhamViDangKyHocPhan (ID_mon, ID_lop) SELECT @ID_mon, @ID_lop
WHERE NOT EXISTS (SELECT 1 FROM BSKT_PhamViDangKyHocPhan WHERE ID_mon = @ID_mon AND ID_lop = @ID_lop);
