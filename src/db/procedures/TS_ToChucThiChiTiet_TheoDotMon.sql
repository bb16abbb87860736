SELECT * FROM TS_ThiSinhDuThi
WHERE ID_dot_tuyen = @ID_dot_tuyen AND Nhom_nganh_thi = @Nhom_nganh_thi AND ID_mon = @ID_mon
ORDER BY So_bao_danh;
