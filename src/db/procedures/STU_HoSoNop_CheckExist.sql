SELECT 1 FROM STU_HoSoNop WHERE ID_sv = @ID_sv AND ID_giay_to = @ID_giay_to;
