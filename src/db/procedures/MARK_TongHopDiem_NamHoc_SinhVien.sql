DELETE FROM MARK_TongHopDiemNam WHERE ID_sv = @ID_sv AND Nam_hoc = @Nam_hoc;
WITH t AS (SELECT t.*, ct.So_hoc_trinh AS TC FROM MARK_Diem d JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon
           JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Nam_hoc_thi = @Nam_hoc
           WHERE d.ID_sv = @ID_sv AND d.ID_dt = @ID_dt AND IFNULL(ct.Khong_tinh_TBCHT, 0) = 0 AND (@KhongTinhDiemHocLaiLan1 = 0 OR d.Nam_hoc = @Nam_hoc)),
m AS (SELECT ID_diem, MAX(TC) AS TC, MAX(Diem_so) AS DMax, (SELECT Diem_so FROM t t1 WHERE t1.ID_diem = t.ID_diem ORDER BY Lan_thi, ID_diem_thi LIMIT 1) AS D1 FROM t GROUP BY ID_diem),
a AS (SELECT ROUND(SUM(D1 * TC) / SUM(TC), 2) AS K1, ROUND(SUM(DMax * TC) / SUM(TC), 2) AS KMax FROM m HAVING COUNT(*) > 0)
INSERT INTO MARK_TongHopDiemNam (ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max)
SELECT @ID_sv, @Nam_hoc, (SELECT x.ID_xep_loai FROM MARK_XepLoaiHocTap x WHERE x.Thang_diem = 4 AND a.KMax >= x.Tu_diem ORDER BY x.Tu_diem DESC LIMIT 1), K1, KMax FROM a;
SELECT changes();
