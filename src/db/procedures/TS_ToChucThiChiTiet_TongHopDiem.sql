SELECT Diem_thi, COUNT(*) AS So_thi_sinh
FROM TS_ThiSinhDuThi
WHERE ID_mon_thi = @ID_mon_thi AND NOT Mien_thi AND Diem_thi IS NOT NULL
  AND (@ID_chuyen_nganh IS NULL OR ID_chuyen_nganh = @ID_chuyen_nganh)
GROUP BY Diem_thi ORDER BY Diem_thi DESC;
