INSERT INTO STU_HoSoNop (ID_sv, ID_giay_to, Ban_chinh, Ban_sao, Ghi_chu_nop) VALUES (@ID_sv, @ID_giay_to, @Ban_chinh, @Ban_sao, @Ghi_chu_nop);
