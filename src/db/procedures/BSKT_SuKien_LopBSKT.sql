SELECT ID, Thu AS thu, Tiet AS tiet, So_tiet, Tu_tuan, Den_tuan, ID_phong, ID_cb FROM BSKT_SuKien WHERE ID_lop_bskt = @ID_lop_bskt ORDER BY Tu_tuan, Thu, Tiet;
