SELECT * FROM PLAN_KeHoachKhac WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc ORDER BY Tu_ngay;
