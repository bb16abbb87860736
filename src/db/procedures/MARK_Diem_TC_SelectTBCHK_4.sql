WITH m AS (SELECT d.ID_sv, d.ID_diem, ct.So_hoc_trinh AS TC, MAX(t.Diem_so) AS D FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv
           JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon AND IFNULL(ct.Khong_tinh_TBCHT, 0) = 0
           JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc
           WHERE sv.ID_lop = @ID_lop GROUP BY d.ID_sv, d.ID_diem, ct.So_hoc_trinh)
SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, ROUND(SUM(m.D * m.TC) / SUM(m.TC), 2) AS TBCHK_4, SUM(m.TC) AS So_tin_chi
FROM m JOIN STU_HoSoSinhVien sv ON sv.ID_sv = m.ID_sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
GROUP BY sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop ORDER BY sv.Ma_sv;
