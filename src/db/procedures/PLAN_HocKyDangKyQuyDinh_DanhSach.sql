SELECT * FROM PLAN_HocKyDangKyQuyDinh WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc;
