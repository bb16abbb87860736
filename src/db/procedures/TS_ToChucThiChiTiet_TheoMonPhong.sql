SELECT * FROM TS_ThiSinhDuThi
WHERE Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he AND Dot_thi = @Dot_thi AND ID_mon = @ID_mon AND ID_phong_thi = @ID_phong_thi
ORDER BY So_bao_danh;
