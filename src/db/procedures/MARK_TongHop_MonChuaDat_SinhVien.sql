WITH c AS (SELECT d.ID_diem, (SELECT t.ID_diem_thi FROM MARK_DiemThi t WHERE t.ID_diem = d.ID_diem
               AND (t.Nam_hoc_thi < @Nam_hoc OR (t.Nam_hoc_thi = @Nam_hoc AND t.Hoc_ky_thi <= @Hoc_ky)) ORDER BY t.Nam_hoc_thi DESC, t.Hoc_ky_thi DESC, t.Lan_thi DESC, t.ID_diem_thi DESC LIMIT 1) AS ID_cuoi
           FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv WHERE ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'),
n AS (SELECT c.ID_diem, x.Hoc_ky_thi AS Hoc_ky_Max, x.Nam_hoc_thi AS Nam_hoc_Max FROM c JOIN MARK_DiemThi x ON x.ID_diem_thi = c.ID_cuoi
      WHERE (x.Diem_chu = 'F' OR x.Ghi_chu IN ('P', 'L', 'K', 'TL', 'TLCN'))
        AND (@isHoc_ky_nam_hoc_hien_tai = 0 OR (x.Hoc_ky_thi = @Hoc_ky AND x.Nam_hoc_thi = @Nam_hoc)))
SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_dem, sv.Ten, sv.Trang_thai_hoc, l.Ten_lop, l.Khoa_hoc, l.Nien_khoa, d.ID_mon, m.Ky_hieu, m.Ten_mon, ct.Kien_thuc,
    '' AS Ghi_chu_no, n.Hoc_ky_Max, n.Nam_hoc_Max, d.ID_diem, t.ID_diem_thi, t.Lan_thi, t.Diem_thi, t.TBCMH, t.Diem_chu, t.Diem_so, t.Ghi_chu, t.Hoc_ky_thi, t.Nam_hoc_thi, t.Ky_phu_thi
FROM n JOIN MARK_Diem d ON d.ID_diem = n.ID_diem JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon LEFT JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = d.ID_dt AND ct.ID_mon = d.ID_mon
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND (t.Nam_hoc_thi < @Nam_hoc OR (t.Nam_hoc_thi = @Nam_hoc AND t.Hoc_ky_thi <= @Hoc_ky))
ORDER BY d.ID_diem, t.Nam_hoc_thi, t.Hoc_ky_thi, t.Lan_thi, t.ID_diem_thi;
