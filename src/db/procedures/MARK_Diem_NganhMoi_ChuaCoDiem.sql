SELECT ct.ID_mon, m.Ky_hieu, m.Ten_mon, ct.So_hoc_trinh, ct.Ky_thu FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon
WHERE ct.ID_dt = @ID_dt AND NOT EXISTS (SELECT 1 FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv AND d.ID_mon = ct.ID_mon AND (@ID_dv = '' OR d.ID_dv = @ID_dv))
ORDER BY ct.Ky_thu, ct.STT_mon;
