SELECT p.ID_phong_thi, p.ID_thi_TS, p.Ten_phong_thi, p.So_thi_sinh, p.So_giam_thi, COUNT(c.ID_thi_TS_chi_tiet) AS So_da_xep
FROM TS_PhongThi p
JOIN TS_ToChucThi t ON t.ID_thi_TS = p.ID_thi_TS
LEFT JOIN TS_ToChucThiChiTiet c ON c.ID_phong_thi = p.ID_phong_thi
WHERE t.ID_mon_thi = @ID_mon_thi
GROUP BY p.ID_phong_thi
HAVING COUNT(c.ID_thi_TS_chi_tiet) >= @Co_thi_sinh
ORDER BY p.ID_phong_thi;
