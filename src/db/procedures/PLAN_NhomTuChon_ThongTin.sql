SELECT ct.ID_dt, ct.ID_mon, m.Ky_hieu, m.Ten_mon, ct.So_hoc_trinh, n.So_mon_tu_chon, n.So_mon_dang_ky, n.So_tin_chi_tu_chon
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon LEFT JOIN PLAN_ChuongTrinhDaoTaoNhomTuChon n ON n.ID_dt = ct.ID_dt AND n.Nhom_tu_chon = ct.Nhom_tu_chon
WHERE ct.ID_dt = @ID_dt AND ct.Nhom_tu_chon = @Nhom_tu_chon ORDER BY ct.STT_mon;
