UPDATE PLAN_LopTinChi_TC SET Huy_lop = @Huy_lop, Ly_do = @Ly_do WHERE ID_lop_bskt = @ID_lop_bskt;
