DELETE FROM BSKT_SuKien WHERE ID_lop_bskt = @ID_lop_bskt;
DELETE FROM PLAN_LopTinChi_TC WHERE ID_lop_bskt = @ID_lop_bskt;
