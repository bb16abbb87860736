SELECT ID_dt, Ten_chuong_trinh, So_hoc_trinh, So_ky_hoc, So_ky_toi_da FROM PLAN_ChuongTrinhDaoTao WHERE @ID_dt = 0 OR ID_dt = @ID_dt ORDER BY ID_dt;
