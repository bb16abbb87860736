SELECT DISTINCT ct.ID_dt, ct.ID_mon, ct.Ky_thu, ct.Kien_thuc, ct.Tu_chon, ct.So_hoc_trinh, mh.Ky_hieu, mh.Ten_mon
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN dmMonHoc mh ON mh.ID_mon = ct.ID_mon
WHERE ct.ID_dt IN (SELECT l.ID_dt FROM STU_vLop l WHERE l.ID_he = @ID_he AND l.ID_khoa = @ID_khoa AND l.Khoa_hoc = @Khoa_hoc
                   AND (@ID_nganh = 0 OR l.ID_nganh = @ID_nganh) AND (@ID_chuyen_nganh = 0 OR l.ID_chuyen_nganh = @ID_chuyen_nganh))
  AND (@Kien_thuc = 0 OR ct.Kien_thuc = @Kien_thuc) AND (@Ky_thu = 0 OR ct.Ky_thu = @Ky_thu)
  AND ((@Bat_buoc = 1 AND IFNULL(ct.Tu_chon, 0) = 0) OR (@Tu_chon = 1 AND ct.Tu_chon = 1) OR (@Bat_buoc = 0 AND @Tu_chon = 0))
ORDER BY ct.Ky_thu, mh.Ten_mon;
