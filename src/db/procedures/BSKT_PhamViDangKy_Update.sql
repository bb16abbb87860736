DELETE FROM BSKT_PhamViDangKy WHERE ID_mon_bskt = @ID_mon_bskt;
INSERT INTO BSKT_PhamViDangKy (ID_mon_bskt, ID_he, ID_khoa, Khoa_hoc, ID_nganh, ID_chuyen_nganh) VALUES (@ID_mon_bskt, @ID_he, @ID_khoa, @Khoa_hoc, @ID_nganh, @ID_chuyen_nganh);
