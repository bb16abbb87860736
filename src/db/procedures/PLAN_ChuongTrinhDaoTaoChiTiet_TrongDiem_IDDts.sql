SELECT DISTINCT ct.ID_mon, ct.ID_dt, ct.STT_mon, m.Ky_hieu, m.Ten_mon, m.Ten_tieng_anh, m.Ten_viet_tat, ct.He_so_diem, ct.So_hoc_trinh, ct.Kien_thuc,
    ct.Mon_chuan_dau_ra, ct.Mon_tot_nghiep, ct.Ky_thu, ct.Nhom_tu_chon, ct.Khong_tinh_TBCHT, ct.Tu_chon
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon WHERE (@ID_dt = '' OR ',' || REPLACE(@ID_dt, ' ', '') || ',' LIKE '%,' || ct.ID_dt || ',%') AND (@ID_bm_chinh = 0 OR ct.ID_bm = @ID_bm_chinh) AND EXISTS (SELECT 1 FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv WHERE d.ID_mon = ct.ID_mon AND d.ID_dt = ct.ID_dt
    AND (@ID_dv = '' OR d.ID_dv = @ID_dv) AND (@Hoc_ky = 0 OR d.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR d.Nam_hoc = @Nam_hoc)
    AND CASE WHEN @ID_sv <> '' THEN d.ID_sv = @ID_sv WHEN @dsID_lop <> '' THEN ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' ELSE 1 END) ORDER BY ct.Ky_thu, ct.STT_mon;
