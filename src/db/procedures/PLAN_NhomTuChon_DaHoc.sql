SELECT @ID_sv AS ID_sv, ct.ID_dt, ct.ID_mon, m.Ky_hieu, m.Ten_mon, ct.So_hoc_trinh, b.TBCMH
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon JOIN (SELECT d.ID_sv, d.ID_mon, MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so, MAX(t.Diem_chu) AS Diem_chu FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv GROUP BY d.ID_sv, d.ID_mon) b ON b.ID_mon = ct.ID_mon
WHERE ct.ID_dt = @ID_dt AND ct.Nhom_tu_chon = @Nhom_tu_chon AND b.TBCMH >= 4 ORDER BY ct.STT_mon;
