INSERT INTO TS_ToChucThiChiTiet (ID_thi_TS, ID_thi_sinh, So_bao_danh, Ghi_chu_thi, ID_phong_thi)
SELECT md.ID_thi_TS, ts.ID_thi_sinh, @So_bao_danh, @Ghi_chu_thi,
       (SELECT p.ID_phong_thi FROM TS_PhongThi p WHERE p.ID_phong_thi = @ID_phong_thi AND p.ID_thi_TS = md.ID_thi_TS)
FROM TS_DanhSachThiSinh ts
JOIN TS_MonThiDot md ON md.ID_dot_tuyen = ts.ID_dot_tuyen AND md.Nhom_nganh_thi = ts.Nhom_nganh_thi
WHERE ts.ID_thi_sinh = @ID_thi_sinh
  AND NOT EXISTS (SELECT 1 FROM TS_ToChucThiChiTiet c WHERE c.ID_thi_sinh = ts.ID_thi_sinh AND c.ID_thi_TS = md.ID_thi_TS);
