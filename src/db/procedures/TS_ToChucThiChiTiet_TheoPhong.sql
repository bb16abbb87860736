SELECT * FROM TS_ThiSinhDuThi WHERE ID_phong_thi = @ID_phong_thi ORDER BY So_bao_danh;
