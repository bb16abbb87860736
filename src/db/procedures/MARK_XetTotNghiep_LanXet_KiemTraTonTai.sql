SELECT 1 FROM MARK_XetTotNghiep_LanXet WHERE Nam_xet_tot_nghiep = @Nam_xet_tot_nghiep AND Lan_xet = @Lan_xet AND ID_he = @ID_he;
