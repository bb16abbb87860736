INSERT INTO BSKT_SuKien (ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Loai_tiet, Tu_tuan, Den_tuan, Tu_ngay, Den_ngay)
VALUES (@ID_lop_bskt, @Thu, @Tiet, @So_tiet, @ID_phong, NULLIF(@ID_cb, ''), @Da_xep_lich, @Loai_tiet, @Tu_tuan, @Den_tuan, @Tu_ngay, @Den_ngay);
SELECT last_insert_rowid();
