SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, d.ID_mon, m.Ky_hieu, ct.So_hoc_trinh, d.TBCMH, d.Diem_so, d.Diem_chu
FROM STU_HoSoSinhVien sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop JOIN MARK_Diem d ON d.ID_sv = sv.ID_sv AND d.ID_dt = l.ID_dt
JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon
WHERE sv.ID_lop = @ID_lop AND (@Ky_thu = 0 OR ct.Ky_thu = @Ky_thu) ORDER BY sv.ID_sv, ct.Ky_thu, ct.STT_mon;
