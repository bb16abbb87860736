DELETE FROM BSKT_PhamViDangKy WHERE ID_mon_bskt = @ID_mon_bskt;
DELETE FROM BSKT_Mon WHERE ID_mon_bskt = @ID_mon_bskt;
