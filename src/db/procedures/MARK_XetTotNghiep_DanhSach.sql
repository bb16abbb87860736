SELECT IFNULL(x.Lock, 0) AS Lock, x.ID_sv, x.Lan_xet AS Lan_thu, x.So_bang, x.TBCHT, x.TBCHT10, x.PhanTram_ThiLai, x.ID_xep_loai, x.Xep_hang, xh.Xep_hang_En, x.Nam_hoc,
    x.So_hieu, x.So_vao_so, x.So_QD, x.Ngay_QD, x.No_GDTC, x.No_GDQP, x.No_TH, x.No_NN, x.Tin_chi_bat_buoc, x.Tin_chi_tu_chon_thieu, x.Tin_chi_da_tich_luy,
    x.Thong_tin_tin_chi_hoc_phan, x.Ky_thieu_tin_chi_tu_chon, x.Ly_do, x.Ly_do_chi_tiet, CAST(x.Dat_tot_nghiep AS INT) AS Dat_tot_nghiep,
    sv.Ma_sv, sv.Ho_ten, sv.Ten, sv.Ngay_sinh, IFNULL(sv.ID_gioi_tinh, 0) AS ID_gioi_tinh, sv.Dan_toc, t.Ten_tinh, l.Ten_lop, l.Khoa_hoc, l.Nien_khoa,
    cn.Chuyen_nganh, cg.Chuyen_nganh_En, ng.Ten_nganh, ng.Ten_nganh_En, k.Ten_khoa, h.Ten_he, he.Ten_he_En
FROM MARK_XetTotNghiep x JOIN STU_HoSoSinhVien sv ON sv.ID_sv = x.ID_sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop LEFT JOIN STU_Tinh t ON t.Ma_tinh = sv.Ma_tinh
LEFT JOIN STU_ChuyenNganh cn ON cn.ID_chuyen_nganh = l.ID_chuyen_nganh LEFT JOIN STU_ChuyenNganh_Nganh cg ON cg.ID_chuyen_nganh = l.ID_chuyen_nganh LEFT JOIN STU_Nganh ng ON ng.ID_nganh = cg.ID_nganh LEFT JOIN STU_Khoa k ON k.ID_khoa = l.ID_khoa
LEFT JOIN dmHe h ON h.ID_he = l.ID_he LEFT JOIN dmHe_TiengAnh he ON he.ID_he = l.ID_he LEFT JOIN MARK_XepHangTotNghiep xh ON xh.ID_xep_hang = x.ID_xep_loai AND xh.Thang_diem = 4
WHERE ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' AND (@Tinh_chat = 0 OR IFNULL(x.Dat_tot_nghiep, 0) = CASE WHEN @Tinh_chat = 1 THEN 1 ELSE 0 END)
ORDER BY l.Ten_lop, sv.Ten, sv.Ho_ten;
