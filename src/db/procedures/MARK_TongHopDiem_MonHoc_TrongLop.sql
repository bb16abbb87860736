SELECT ct.ID_mon, m.Ky_hieu, m.Ten_mon, ct.So_hoc_trinh, ct.Ky_thu
FROM STU_Lop l JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = l.ID_dt JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon
WHERE l.ID_lop = @ID_lop AND (@Ky_thu = 0 OR ct.Ky_thu = @Ky_thu) ORDER BY ct.Ky_thu, ct.STT_mon;
