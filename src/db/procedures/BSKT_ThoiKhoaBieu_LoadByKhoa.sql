SELECT * FROM BSKT_vThoiKhoaBieu WHERE ID_dot_tuyen = @Ky_dang_ky AND ID_khoa = @ID_khoa ORDER BY Ten_mon, ID_lop_bskt, ID;
