WITH m AS (SELECT d.ID_sv, d.ID_diem, ct.So_hoc_trinh AS TC, MAX(t.Diem_so) AS D FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv
           JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon AND IFNULL(ct.Khong_tinh_TBCHT, 0) = 0
           JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND (t.Nam_hoc_thi < @Nam_hoc OR (t.Nam_hoc_thi = @Nam_hoc AND t.Hoc_ky_thi <= @Hoc_ky))
           WHERE sv.ID_lop = @ID_lop GROUP BY d.ID_sv, d.ID_diem, ct.So_hoc_trinh HAVING MAX(t.Diem_so) > 0)
SELECT ID_sv, ROUND(SUM(D * TC) / SUM(TC), 2) AS TBCTL_4, SUM(TC) AS So_tin_chi FROM m GROUP BY ID_sv ORDER BY ID_sv;
