DELETE FROM MARK_TongHopDiemToanKhoa WHERE ID_sv = @ID_sv AND ID_dt = @ID_dt AND Ky_thus = @Ky_thus;
WITH t AS (SELECT t.*, ct.So_hoc_trinh AS TC FROM MARK_Diem d JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon
           JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND (@Ky_phu OR IFNULL(t.Ky_phu_thi, 0) = 0)
           WHERE d.ID_sv = @ID_sv AND d.ID_dt = @ID_dt AND IFNULL(ct.Khong_tinh_TBCHT, 0) = 0
             AND (@Ky_thus = '' OR ',' || REPLACE(@Ky_thus, ' ', '') || ',' LIKE '%,' || ct.Ky_thu || ',%')),
m AS (SELECT ID_diem, MAX(TC) AS TC, MAX(Diem_so) AS DMax, (SELECT Diem_so FROM t t1 WHERE t1.ID_diem = t.ID_diem ORDER BY Lan_thi, ID_diem_thi LIMIT 1) AS D1 FROM t GROUP BY ID_diem),
a AS (SELECT ROUND(SUM(D1 * TC) / SUM(TC), 2) AS K1, ROUND(SUM(DMax * TC) / SUM(TC), 2) AS KMax, SUM(CASE WHEN DMax > 0 THEN TC ELSE 0 END) AS TL FROM m HAVING COUNT(*) > 0)
INSERT INTO MARK_TongHopDiemToanKhoa (ID_sv, ID_dt, Ky_thus, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max, So_hoc_trinh_tl)
SELECT @ID_sv, @ID_dt, @Ky_thus, (SELECT x.ID_xep_loai FROM MARK_XepLoaiHocTap x WHERE x.Thang_diem = 4 AND a.KMax >= x.Tu_diem ORDER BY x.Tu_diem DESC LIMIT 1), K1, KMax, TL FROM a;
SELECT changes();
