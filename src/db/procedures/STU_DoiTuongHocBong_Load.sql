SELECT ID_dt_hb, Ma_dt, Ten_dt FROM STU_DoiTuongHocBong ORDER BY ID_dt_hb;
