SELECT p.ID_phong_thi, p.ID_thi_TS, p.Ten_phong_thi, p.So_thi_sinh, p.So_giam_thi, COUNT(c.ID_thi_TS_chi_tiet) AS So_da_xep
FROM TS_PhongThi p
JOIN TS_MonThiDot md ON md.ID_thi_TS = p.ID_thi_TS
LEFT JOIN TS_ToChucThiChiTiet c ON c.ID_phong_thi = p.ID_phong_thi
WHERE md.ID_dot_tuyen = @ID_dot_tuyen AND md.Nhom_nganh_thi = @Nhom_nganh_thi AND md.ID_mon = @ID_mon
GROUP BY p.ID_phong_thi
ORDER BY p.ID_phong_thi;
