DELETE FROM MARK_XetTotNghiep_LanXet WHERE ID_xet_tot_nghiep = @ID_xet_tot_nghiep;
