UPDATE STU_HoSoNop SET Ban_chinh = @Ban_chinh, Ban_sao = @Ban_sao, Ghi_chu_nop = @Ghi_chu_nop WHERE ID_sv = @ID_sv AND ID_giay_to = @ID_giay_to;
