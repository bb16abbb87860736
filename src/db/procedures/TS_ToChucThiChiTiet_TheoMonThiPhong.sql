SELECT * FROM TS_ThiSinhDuThi WHERE ID_mon_thi = @ID_mon_thi AND ID_phong_thi = @ID_phong_thi ORDER BY So_bao_danh;
