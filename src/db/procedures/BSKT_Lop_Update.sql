UPDATE PLAN_LopTinChi_TC SET ID_mon_bskt = @ID_mon_bskt, ID_lop_lt = @ID_lop_lt, STT_lop = @STT_lop, STT_lop_lt = @STT_lop_lt, Ky_hieu_lop = @Ky_hieu_lop, Ten_lop_bskt = @Ten_lop_bskt,
    So_sv_min = @So_sv_min, So_sv_max = @So_sv_max, Tu_ngay = @Tu_ngay, Den_ngay = @Den_ngay, Tu_tuan = @Tu_tuan, Den_tuan = @Den_tuan, So_tiet_tuan = @So_tiet_tuan,
    ID_phong = @ID_phong, ID_cb = @ID_cb, Ca_hoc = @Ca_hoc, ID_chuyen_nganh = @ID_chuyen_nganh, ID_chuyen_nganhs = @ID_chuyen_nganhs
WHERE ID_lop_bskt = @ID_lop_bskt;
