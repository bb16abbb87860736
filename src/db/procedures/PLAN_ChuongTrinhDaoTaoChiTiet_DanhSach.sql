SELECT ct.*, mh.Ky_hieu, mh.Ten_mon FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN dmMonHoc mh ON mh.ID_mon = ct.ID_mon
WHERE (@Kien_thuc = 0 OR ct.Kien_thuc = @Kien_thuc) AND (@Ky_thu = 0 OR ct.Ky_thu = @Ky_thu)
  AND ((@Bat_buoc = 1 AND ct.Bat_buoc = 1) OR (@Tu_chon = 1 AND ct.Bat_buoc = 0) OR (@Bat_buoc = 0 AND @Tu_chon = 0))
  AND ct.ID_he = @ID_he AND ct.ID_khoa = @ID_khoa AND ct.ID_nganh = @ID_nganh AND (@ID_chuyen_nganh = 0 OR ct.ID_chuyen_nganh = @ID_chuyen_nganh) AND ct.Khoa_hoc = @Khoa_hoc
ORDER BY ct.Ky_thu, mh.Ten_mon;
