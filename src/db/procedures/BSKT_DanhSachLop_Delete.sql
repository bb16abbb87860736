DELETE FROM BSKT_DanhSachLop WHERE ID_thi_sinh = @ID_thi_sinh AND ID_lop_bskt = @ID_lop_tc;
