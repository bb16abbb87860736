SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, d.ID_mon, m.Ky_hieu, m.Ten_mon, ct.So_hoc_trinh AS So_tin_chi,
    MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so, (SELECT t2.Diem_chu FROM MARK_DiemThi t2 WHERE t2.ID_diem = d.ID_diem AND t2.Hoc_ky_thi = @Hoc_ky AND t2.Nam_hoc_thi = @Nam_hoc ORDER BY t2.Diem_so DESC LIMIT 1) AS Diem_chu
FROM STU_HoSoSinhVien sv JOIN MARK_Diem d ON d.ID_sv = sv.ID_sv JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon
LEFT JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc
WHERE sv.ID_lop = @ID_lop GROUP BY sv.ID_sv, sv.Ma_sv, sv.Ho_ten, d.ID_diem, d.ID_mon, m.Ky_hieu, m.Ten_mon, ct.So_hoc_trinh ORDER BY sv.Ma_sv, m.Ky_hieu;
