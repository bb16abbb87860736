SELECT 1 FROM MARK_XetTotNghiep_LanXet r
JOIN MARK_XetTotNghiep x ON x.ID_he = r.ID_he AND x.Nam_hoc = r.Nam_xet_tot_nghiep AND x.Lan_xet = r.Lan_xet
WHERE r.ID_xet_tot_nghiep = @ID_xet_tot_nghiep;
