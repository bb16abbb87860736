SELECT ID_cb, Ma_cb, Ho_ten, ID_bm FROM PLAN_GiaoVien WHERE @Co_huu = 0 OR Co_huu = 1 ORDER BY Ho_ten;
