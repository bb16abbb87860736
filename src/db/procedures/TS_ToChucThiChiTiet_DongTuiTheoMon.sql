SELECT * FROM TS_ThiSinhDuThi
WHERE Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he AND Dot_thi = @Dot_thi AND ID_mon = @ID_mon
  AND ID_phong_thi IS NOT NULL AND NOT Mien_thi
ORDER BY Tui_so, So_phach, So_bao_danh;
