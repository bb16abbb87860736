DELETE FROM BSKT_PhamViDangKy WHERE ID_mon_bskt = @ID_mon_bskt;
