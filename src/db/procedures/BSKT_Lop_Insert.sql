INSERT INTO PLAN_LopTinChi_TC (ID_mon_bskt, ID_lop_lt, STT_lop, STT_lop_lt, Ky_hieu_lop, Ten_lop_bskt, So_sv_min, So_sv_max, Tu_ngay, Den_ngay, Tu_tuan, Den_tuan,
    So_tiet_tuan, ID_phong, ID_cb, Ca_hoc, Huy_lop, ID_chuyen_nganh, ID_chuyen_nganhs)
VALUES (@ID_mon_bskt, @ID_lop_lt, @STT_lop, @STT_lop_lt, @Ky_hieu_lop, @Ten_lop_bskt, @So_sv_min, @So_sv_max, @Tu_ngay, @Den_ngay, @Tu_tuan, @Den_tuan,
    @So_tiet_tuan, @ID_phong, @ID_cb, @Ca_hoc, 0, @ID_chuyen_nganh, @ID_chuyen_nganhs);
SELECT last_insert_rowid();
