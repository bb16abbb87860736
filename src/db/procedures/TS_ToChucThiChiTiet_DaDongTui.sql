SELECT * FROM TS_ThiSinhDuThi
WHERE ID_mon_thi = @ID_mon_thi AND Tui_so IS NOT NULL AND Tui_so <> @Tui_so
ORDER BY Tui_so, So_phach;
