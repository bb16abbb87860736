SELECT p.ID_phong_thi, p.ID_thi_TS, p.Ten_phong_thi, p.So_thi_sinh, p.So_giam_thi, md.ID_mon_thi, md.Ten_mon_thi
FROM TS_PhongThi p
JOIN TS_MonThiDot md ON md.ID_thi_TS = p.ID_thi_TS
WHERE md.Nam_tuyen_sinh = @Nam_tuyen_sinh AND md.ID_he = @ID_he AND md.Dot_thi = @Dot_thi
  AND NOT EXISTS (SELECT 1 FROM TS_ToChucThiChiTiet c WHERE c.ID_phong_thi = p.ID_phong_thi)
ORDER BY p.ID_phong_thi;
