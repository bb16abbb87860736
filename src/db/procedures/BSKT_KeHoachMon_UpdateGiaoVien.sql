UPDATE BSKT_KeHoachMon SET ID_cb = @ID_cb, ID_phong_hoc = @ID_phong_hoc WHERE ID_kh_mon = @ID_kh_mon;
