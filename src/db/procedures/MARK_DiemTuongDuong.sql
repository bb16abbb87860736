SELECT sv.ID_sv, ct.ID_mon, ct.ID_dt, ct.STT_mon, m.Ky_hieu, m.Ten_mon, m.Ten_viet_tat, ct.He_so_diem, ct.So_hoc_trinh, ct.Kien_thuc,
    ct.Mon_chuan_dau_ra, ct.Mon_tot_nghiep, ct.Ky_thu, ct.Nhom_tu_chon, ct.Khong_tinh_TBCHT, ct.Tu_chon,
    m1.Ten_mon AS Ten_mon_tuong_duong1, m1.Ky_hieu AS Ky_hieu_tuong_duong1, m2.Ten_mon AS Ten_mon_tuong_duong2, m2.Ky_hieu AS Ky_hieu_tuong_duong2,
    t.Hoc_ky_thi, t.Nam_hoc_thi, t.Lan_thi, IFNULL(t.Ky_phu_thi, 0) AS ky_phu, t.TBCMH, t.Diem_thi, t.Diem_chu, t.Diem_so, t.Ghi_chu
FROM PLAN_MonTuongDuong td
JOIN PLAN_ChuongTrinhDaoTaoChiTiet ct ON ct.ID_dt = td.ID_dt AND ct.ID_mon = td.ID_mon
JOIN MARK_MonHoc m ON m.ID_mon = td.ID_mon
LEFT JOIN MARK_MonHoc m1 ON m1.ID_mon = td.ID_mon_tuong_duong1
LEFT JOIN MARK_MonHoc m2 ON m2.ID_mon = td.ID_mon_tuong_duong2
JOIN STU_HoSoSinhVien sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop AND l.ID_dt = td.ID_dt
JOIN MARK_Diem d ON d.ID_sv = sv.ID_sv AND d.ID_mon IN (td.ID_mon_tuong_duong1, td.ID_mon_tuong_duong2)
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem
WHERE CASE WHEN @ID_sv <> '' THEN sv.ID_sv = @ID_sv ELSE ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' END AND (@Hoc_ky = 0 OR t.Hoc_ky_thi = @Hoc_ky) AND (@Nam_hoc = '' OR t.Nam_hoc_thi = @Nam_hoc)
ORDER BY sv.ID_sv, ct.ID_mon, t.Nam_hoc_thi, t.Hoc_ky_thi, t.Lan_thi;
