UPDATE STU_TheSinhVien SET Xin_cap_lai_the_sv = 1, Ngay_xin_cap_lai_the_sv = @Ngay WHERE ID_sv = @ID_sv;
