UPDATE STU_PhanLoaiHocBong SET HB_HT = @HB_HT, Phan_tram_HB = @Phan_tram_HB
WHERE ID_he = @ID_he AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND ID_xep_loai_hb = @ID_xep_loai_hb;
