SELECT * FROM BSKT_DanhSachLop WHERE ID_lop_bskt = @ID_lop_tc AND ID_thi_sinh = @ID_sv;
