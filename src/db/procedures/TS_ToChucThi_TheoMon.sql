SELECT t.*, m.ID_mon, m.Ten_mon_thi
FROM TS_ToChucThi t
JOIN TS_MonThi m ON m.ID_mon_thi = t.ID_mon_thi
WHERE m.ID_dot_tuyen = @ID_dot_tuyen AND m.Nhom_nganh_thi = @Nhom_nganh_thi AND m.ID_mon = @ID_mon;
