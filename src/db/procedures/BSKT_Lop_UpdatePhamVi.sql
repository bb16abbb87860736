UPDATE PLAN_LopTinChi_TC SET ID_chuyen_nganh = @ID_chuyen_nganh, ID_chuyen_nganhs = @ID_chuyen_nganhs WHERE ID_lop_bskt = @ID_lop_bskt;
