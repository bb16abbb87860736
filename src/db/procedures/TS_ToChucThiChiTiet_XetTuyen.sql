SELECT * FROM TS_ThiSinhDuThi WHERE ID_dot_tuyen = @ID_dot_tuyen ORDER BY So_bao_danh, ID_mon_thi;
