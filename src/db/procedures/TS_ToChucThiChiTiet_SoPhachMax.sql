SELECT IFNULL(MAX(CAST(SUBSTR(So_phach, -@Length) AS INTEGER)), 0) AS So_phach_Max
FROM TS_ThiSinhDuThi
WHERE Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he AND Dot_thi = @Dot_thi AND ID_dot_tuyen = @ID_dot_tuyen AND ID_mon = @ID_mon;
