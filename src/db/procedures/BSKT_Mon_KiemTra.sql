SELECT ID_mon_bskt FROM BSKT_Mon
WHERE ID_dot_tuyen = @ID_dot_tuyen AND ID_mon_bskt <> @ID_mon_bskt
  AND ((@Ky_hieu_lop IS NULL AND ID_mon = @ID_mon AND So_tin_chi = @So_tin_chi) OR Ky_hieu_lop = @Ky_hieu_lop);
