SELECT * FROM TS_ThiSinhDuThi
WHERE ID_dot_tuyen = @ID_dot_tuyen AND ID_mon_thi = @ID_mon_thi AND Nhom_nganh_thi = @Nhom_nganh_thi
ORDER BY So_bao_danh;
