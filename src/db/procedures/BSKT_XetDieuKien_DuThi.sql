SELECT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten,
    (SELECT COUNT(*) FROM BSKT_DanhSachLop d WHERE d.ID_thi_sinh = ts.ID_thi_sinh AND IFNULL(d.Rut_huy, 0) = 0 AND IFNULL(d.Diem, 0) < 5) AS So_mon_chua_dat,
    CASE WHEN EXISTS (SELECT 1 FROM BSKT_DanhSachLop d WHERE d.ID_thi_sinh = ts.ID_thi_sinh AND IFNULL(d.Rut_huy, 0) = 0 AND IFNULL(d.Diem, 0) < 5) THEN 0 ELSE 1 END AS Du_dieu_kien
FROM TS_HoSoThiSinh ts JOIN TS_HoSoThiSinh_ChuyenNganh cn ON cn.ID_thi_sinh = ts.ID_thi_sinh
WHERE ts.TS_DotTuyenSinh_ID = @ID_dot_tuyen AND cn.ID_chuyen_nganh = @Thuoc_nganh ORDER BY ts.Ten;
