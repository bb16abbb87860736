SELECT Tui_so, COUNT(*) AS So_bai, MIN(So_phach) AS Tu_phach, MAX(So_phach) AS Den_phach
FROM TS_ThiSinhDuThi
WHERE Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he AND Dot_thi = @Dot_thi AND ID_mon = @ID_mon AND Tui_so IS NOT NULL
GROUP BY Tui_so ORDER BY Tui_so;
