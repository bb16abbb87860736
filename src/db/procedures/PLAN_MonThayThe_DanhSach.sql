SELECT @ID_sv AS ID_sv, tt.ID_mon_thay_the AS ID_mon, m.Ky_hieu, m.Ten_mon, IFNULL(ct.So_hoc_trinh, 0) AS So_hoc_trinh, b.TBCMH, b.Diem_so, b.Diem_chu
FROM PLAN_MonThayThe tt JOIN MARK_MonHoc m ON m.ID_mon = tt.ID_mon_thay_the
LEFT JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = tt.ID_dt AND ct.ID_mon = tt.ID_mon_thay_the
LEFT JOIN (SELECT d.ID_sv, d.ID_mon, MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so, MAX(t.Diem_chu) AS Diem_chu FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv GROUP BY d.ID_sv, d.ID_mon) b ON b.ID_mon = tt.ID_mon_thay_the
WHERE tt.ID_dt = @ID_dt AND tt.ID_mon = @ID_mon;
