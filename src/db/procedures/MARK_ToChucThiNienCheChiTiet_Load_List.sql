SELECT t.ID_thi, t.Hoc_ky, t.Nam_hoc, t.ID_mon, mh.Ten_mon, t.ID_lop, l.Ten_lop, t.Dot_thi, t.Lan_thi, t.Ngay_thi, t.Cap_tiet, ct.ID_phong, ph.So_phong, ct.ID_giao_vien, gv.Ho_ten, ct.Ghi_chu
FROM MARK_ToChucThiNienChe t JOIN MARK_ToChucThiNienCheChiTiet ct ON ct.ID_thi = t.ID_thi LEFT JOIN dmMonHoc mh ON mh.ID_mon = t.ID_mon LEFT JOIN STU_Lop l ON l.ID_lop = t.ID_lop
LEFT JOIN PLAN_PhongHoc ph ON ph.ID_phong = ct.ID_phong LEFT JOIN PLAN_GiaoVien gv ON gv.ID_cb = ct.ID_giao_vien
WHERE t.Hoc_ky = @Hoc_ky AND t.Nam_hoc = @Nam_hoc ORDER BY t.Ngay_thi, t.Cap_tiet, ph.So_phong;
