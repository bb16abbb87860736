SELECT m.ID_mon_thi, m.ID_mon, m.Ten_mon_thi, t.ID_thi_TS, t.Ngay_thi, t.Thoi_gian_lam_bai, t.ID_hinh_thuc_thi, t.Locked
FROM TS_MonThi m
LEFT JOIN TS_ToChucThi t ON t.ID_mon_thi = m.ID_mon_thi
WHERE m.ID_dot_tuyen = @ID_dot_tuyen AND m.Nhom_nganh_thi = @Nhom_nganh_thi
ORDER BY m.ID_mon_thi;
