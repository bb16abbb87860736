SELECT DISTINCT ct.ID_mon, ct.ID_dt, ct.STT_mon, m.Ky_hieu, m.Ten_mon, m.Ten_tieng_anh, m.Ten_viet_tat, ct.He_so_diem, ct.So_hoc_trinh, ct.Kien_thuc,
    ct.Mon_chuan_dau_ra, ct.Mon_tot_nghiep, ct.Ky_thu, ct.Nhom_tu_chon, ct.Khong_tinh_TBCHT, ct.Tu_chon
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct JOIN MARK_MonHoc m ON m.ID_mon = ct.ID_mon JOIN STU_Lop l ON l.ID_dt = ct.ID_dt WHERE (@ID_dt = 0 OR ct.ID_dt = @ID_dt) AND ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || l.ID_lop || ',%' AND (@ID_bm_chinh = 0 OR ct.ID_bm = @ID_bm_chinh) ORDER BY ct.Ky_thu, ct.STT_mon;
