DELETE FROM BSKT_SuKien WHERE ID_lop_bskt = @ID_lop_bskt;
DELETE FROM BSKT_Lop WHERE ID_lop_bskt = @ID_lop_bskt;
