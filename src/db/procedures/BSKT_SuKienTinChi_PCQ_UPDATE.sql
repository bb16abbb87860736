UPDATE BSKT_SuKien SET ID_lop_bskt = @ID_lop_bskt, Thu = @Thu, Tiet = @Tiet, So_tiet = @So_tiet, ID_phong = @ID_phong, ID_cb = NULLIF(@ID_cb, ''),
    Da_xep_lich = @Da_xep_lich, Loai_tiet = @Loai_tiet, Tu_tuan = @Tu_tuan, Den_tuan = @Den_tuan, Tu_nam = @Tu_nam, Den_nam = @Den_nam, Tu_ngay = @Tu_ngay, Den_ngay = @Den_ngay
WHERE ID = @ID;
