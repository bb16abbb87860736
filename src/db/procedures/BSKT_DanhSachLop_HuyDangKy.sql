UPDATE BSKT_DanhSachLop SET Huy_dang_ky = 1, Ly_do = @Ly_do WHERE ID_lop_bskt = @ID_lop_bskt AND ID_thi_sinh = @ID_thi_sinh;
