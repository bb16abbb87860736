SELECT ID_phong_thi, Ten_phong_thi, COUNT(*) AS So_thi_sinh
FROM TS_ThiSinhDuThi
WHERE Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he AND Dot_thi = @Dot_thi AND ID_mon = @ID_mon AND ID_phong_thi IS NOT NULL
  AND ',' || REPLACE(@ID_chuyen_nganh_list, ' ', '') || ',' LIKE '%,' || ID_chuyen_nganh || ',%'
GROUP BY ID_phong_thi, Ten_phong_thi
ORDER BY ID_phong_thi;
