UPDATE MARK_XetTotNghiep_LanXet SET Nam_xet_tot_nghiep = @Nam_xet_tot_nghiep, Lan_xet = @Lan_xet, ID_he = @ID_he, Ngay_xet = @Ngay_xet WHERE ID_xet_tot_nghiep = @ID_xet_tot_nghiep;
