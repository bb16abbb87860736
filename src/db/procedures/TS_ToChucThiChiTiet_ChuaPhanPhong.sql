SELECT * FROM TS_ThiSinhDuThi
WHERE ID_dot_tuyen = @ID_dot_tuyen AND ID_mon_thi = @ID_mon_thi AND Nhom_nganh_thi = @Nhom_nganh_thi
  AND ID_phong_thi IS NULL AND NOT Mien_thi
ORDER BY So_bao_danh;
