UPDATE BSKT_DanhSachLop SET Diem_CC = @Diem_CC, Diem_KT = @Diem_KT, Diem_Thi = @Diem_Thi, Diem = @Diem WHERE ID_thi_sinh = @ID_thi_sinh AND ID_lop_bskt = @ID_lop_bskt;
