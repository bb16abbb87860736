SELECT d.ID_diem, d.ID_sv, d.ID_mon, m.Ky_hieu, m.Ten_mon, d.Hoc_ky, d.Nam_hoc, t.Lan_thi, t.Hoc_ky_thi, t.Nam_hoc_thi, t.Diem_thi, t.TBCMH, t.Diem_so, t.Diem_chu, t.Ghi_chu, ct.So_hoc_trinh
FROM MARK_Diem d JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon LEFT JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem LEFT JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon
WHERE d.ID_sv = @ID_sv AND (@ID_dv = '' OR d.ID_dv = @ID_dv) AND (@ID_dt = 0 OR d.ID_dt = @ID_dt) ORDER BY d.Nam_hoc, d.Hoc_ky, m.Ky_hieu, t.Lan_thi;
