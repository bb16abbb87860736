SELECT * FROM BSKT_vThoiKhoaBieu WHERE ID_dot_tuyen = @ID_dot_tuyen AND Tu_tuan <= @Tuan_thu AND Den_tuan >= @Tuan_thu ORDER BY Ten_mon, ID_lop_bskt, ID;
