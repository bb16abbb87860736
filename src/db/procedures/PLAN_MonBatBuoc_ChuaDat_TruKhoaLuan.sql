SELECT @ID_sv AS ID_sv, ct.ID_dt, ct.ID_mon, m.Ky_hieu, m.Ten_mon, ct.So_hoc_trinh, b.TBCMH
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon LEFT JOIN (SELECT d.ID_sv, d.ID_mon, MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so, MAX(t.Diem_chu) AS Diem_chu FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv GROUP BY d.ID_sv, d.ID_mon) b ON b.ID_mon = ct.ID_mon
WHERE ct.ID_dt = @ID_dt AND (@Ky_thu = 0 OR ct.Ky_thu <= @Ky_thu) AND b.ID_mon IS NULL
  AND NOT EXISTS (SELECT 1 FROM Mark_HocPhanMien x WHERE x.ID_sv = @ID_sv AND x.ID_mon = ct.ID_mon) AND IFNULL(ct.Tu_chon, 0) = 0 AND IFNULL(ct.Mon_tot_nghiep, 0) = 0
ORDER BY ct.Ky_thu, ct.STT_mon;
