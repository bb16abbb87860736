SELECT Tui_so, COUNT(*) AS So_bai, MIN(So_phach) AS Tu_phach, MAX(So_phach) AS Den_phach
FROM TS_ThiSinhDuThi WHERE ID_mon_thi = @ID_mon_thi AND Tui_so IS NOT NULL
GROUP BY Tui_so ORDER BY Tui_so;
