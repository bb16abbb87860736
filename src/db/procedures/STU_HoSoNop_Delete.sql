DELETE FROM STU_HoSoNop WHERE ID_sv = @ID_sv AND (@ID_giay_to = -1 OR ID_giay_to = @ID_giay_to);
