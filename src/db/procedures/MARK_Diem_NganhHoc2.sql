WITH d AS (
    SELECT d.* FROM MARK_Diem d LEFT JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv
    WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND d.ID_dt = @ID_dt AND (@ID_mon = 0 OR d.ID_mon = @ID_mon) AND (@Hoc_ky = 0 OR d.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR d.Nam_hoc = @Nam_hoc))
SELECT d.ID_diem, d.ID_dv, d.ID_sv, d.ID_he, d.ID_mon, d.ID_dt, d.Hoc_ky, d.Nam_hoc, d.Tinh_tich_luy, d.Duyet, d.ThongTu_QuyChe,
    dd.ID_diem_danh, dd.Hoc_ky AS Hoc_ky_DD, dd.Nam_hoc AS Nam_hoc_DD, dd.Ky_phu AS Ky_phu_DD, dd.So_tiet_nghi_co_phep, dd.So_tiet_nghi_khong_phep,
    dd.So_tiet_nghi, dd.Kien_tap, dd.So_lan_vi_pham, dd.Thieu_bai_thuc_hanh, dd.Ghi_chu AS Ghi_chu_DD, dd.Locked AS Locked_dd,
    m.Ly_thuyet, m.Thuc_hanh, m.Bai_tap_lon, m.Bai_tap,
    tp.ID_diem_tp, tp.ID_thanh_phan, c.Ky_hieu AS Ky_hieu_thanh_phan, c.Ty_le, c.Nhom, c.Ty_le_nhom, tp.Diem, COALESCE(tp.Ly_do, tpt.Ly_do) AS Ly_do,
    tp.Locked AS Locked_tp, tp.Locked_kt AS Locked_tp_kt, tp.Lan_thi AS Lan_thi_diem_tp, tp.Hoc_ky AS Hoc_ky_TP, tp.Nam_hoc AS Nam_hoc_TP, tp.Ky_phu,
    IFNULL(c.Nhom_thanh_phan, 0) AS Nhom_thanh_phan, IFNULL(c.He_so_tp, 0) AS He_so_tp, IFNULL(c.Nhom_tp_con, 0) AS Nhom_tp_con, IFNULL(c.He_so_tp_con, 0) AS He_so_tp_con,
    tp.Ghi_chu AS Ghi_chu_tp, tp.GhiChuNhapDiemId,
    t.ID_diem_thi, t.Lan_thi, t.Diem_thi, t.TBCMH, t.Diem_chu, t.Diem_so, t.Ghi_chu, t.Ghi_chu_thi, t.Locked, t.Locked_kt, t.Hoc_ky_thi, t.Nam_hoc_thi, t.Ky_phu_thi,
    tpt.ID_diem_tp_thi, tpt.ID_thanh_phan_thi, tpt.Lan_thi AS Lan_thi_tp, ct.Ty_le AS Ty_le_thi, ct.Nhom AS Nhom_thi, ct.Ty_le_nhom AS Ty_le_nhom_thi,
    tpt.Diem AS Diem_thi_tp, ct.Ten_thanh_phan AS Ten_thanh_phan_thi, IFNULL(ct.Diem_toi_da, 10) AS Diem_toi_da, IFNULL(ct.DiemDatTu, 0) AS DiemDatTu,
    IFNULL(ct.ThiLai_KeThuaDiemDat, 0) AS ThiLai_KeThuaDiemDat, tpt.Locked AS Locked_tp_thi, tpt.Locked_kt AS Locked_tp_thi_kt
FROM d
JOIN (SELECT 0 AS k UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3) s
LEFT JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon
LEFT JOIN MARK_DiemDanh dd ON s.k = 1 AND dd.ID_diem = d.ID_diem
LEFT JOIN MARK_DiemThanhPhan tp ON s.k = 2 AND tp.ID_diem = d.ID_diem
LEFT JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan
LEFT JOIN MARK_DiemThi t ON s.k = 3 AND t.ID_diem = d.ID_diem
LEFT JOIN MARK_DiemThanhPhanThi tpt ON tpt.ID_diem_thi = t.ID_diem_thi
LEFT JOIN MARK_ThanhPhanThi ct ON ct.ID_thanh_phan_thi = tpt.ID_thanh_phan_thi
WHERE s.k = 0 OR dd.ID_diem_danh IS NOT NULL OR tp.ID_diem_tp IS NOT NULL OR t.ID_diem_thi IS NOT NULL
ORDER BY d.ID_diem, s.k, t.ID_diem_thi, tpt.ID_diem_tp_thi;
