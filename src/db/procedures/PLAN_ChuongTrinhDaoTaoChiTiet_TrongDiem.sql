SELECT DISTINCT ct.ID_mon, ct.ID_dt, ct.STT_mon, m.Ky_hieu, m.Ten_mon, m.Ten_tieng_anh, m.Ten_viet_tat, IFNULL(ct.He_so_diem, 1) AS He_so_diem, IFNULL(ct.So_hoc_trinh, 0) AS So_hoc_trinh,
    IFNULL(ct.Kien_thuc, 0) AS Kien_thuc, IFNULL(ct.Mon_chuan_dau_ra, 0) AS Mon_chuan_dau_ra, IFNULL(ct.Mon_tot_nghiep, 0) AS Mon_tot_nghiep, IFNULL(ct.Ky_thu, 0) AS Ky_thu,
    IFNULL(ct.Nhom_tu_chon, 0) AS Nhom_tu_chon, IFNULL(ct.Nhom_tu_chon_chung, 0) AS Nhom_tu_chon_chung, IFNULL(ct.Khong_tinh_TBCHT, 0) AS Khong_tinh_TBCHT, IFNULL(ct.Tu_chon, 0) AS Tu_chon,
    (SELECT MIN(td.ID_mon_tuong_duong1) FROM PLAN_MonTuongDuong td WHERE td.ID_dt = ct.ID_dt AND td.ID_mon = ct.ID_mon) AS Id_mon_td,
    (SELECT COUNT(*) FROM PLAN_MonTuongDuong td WHERE td.ID_dt = ct.ID_dt AND td.ID_mon = ct.ID_mon) AS So_mon_td
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon WHERE (@ID_dt = 0 OR ct.ID_dt = @ID_dt) AND (@ID_bm_chinh = 0 OR ct.ID_bm = @ID_bm_chinh) AND EXISTS (SELECT 1 FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv WHERE d.ID_mon = ct.ID_mon AND d.ID_dt = ct.ID_dt
    AND (@ID_dv = '' OR d.ID_dv = @ID_dv) AND (@Hoc_ky = 0 OR d.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR d.Nam_hoc = @Nam_hoc)
    AND CASE WHEN @ID_sv <> '' THEN d.ID_sv = @ID_sv WHEN @dsID_lop <> '' THEN ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' ELSE 1 END) ORDER BY ct.Ky_thu, ct.STT_mon;
