INSERT INTO BSKT_SuKien (ID_lop_bskt, Thu, Tiet, So_tiet, ID_phong, ID_cb, Da_xep_lich, Loai_tiet, Tu_tuan, Den_tuan, Tu_ngay, Den_ngay, Tu_nam, Den_nam)
SELECT @ID_lop_bskt_paste, Thu,
    CASE WHEN @Doi_buoi = 1 THEN (Tiet + 5) % 10 WHEN @Doi_cap_tiet = 1 THEN CASE WHEN Tiet % 5 < 2 THEN Tiet + 2 ELSE Tiet - 2 END ELSE Tiet END,
    So_tiet, ID_phong, ID_cb, Da_xep_lich, Loai_tiet, Tu_tuan, Den_tuan, Tu_ngay, Den_ngay, Tu_nam, Den_nam
FROM BSKT_SuKien WHERE ID_lop_bskt = @ID_lop_bskt_copy;
