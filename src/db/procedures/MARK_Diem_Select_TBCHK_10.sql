WITH m AS (SELECT d.ID_diem, ct.So_hoc_trinh AS TC, MAX(t.TBCMH) AS D FROM MARK_Diem d
           JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon AND IFNULL(ct.Khong_tinh_TBCHT, 0) = 0
           JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc
           WHERE d.ID_sv = @ID_sv GROUP BY d.ID_diem, ct.So_hoc_trinh)
SELECT ROUND(SUM(D * TC) / SUM(TC), 2) AS TBCHK_10, SUM(TC) AS So_hoc_trinh FROM m HAVING COUNT(*) > 0;
