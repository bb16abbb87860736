UPDATE BSKT_DanhSachLop SET ID_lop_bskt = @ID_lop_tc_den WHERE ID_thi_sinh = @ID_sv AND ID_lop_bskt = @ID_lop_tc_tu;
