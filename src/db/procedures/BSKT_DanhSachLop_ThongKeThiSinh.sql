SELECT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, COUNT(*) AS So_lop_dang_ky
FROM BSKT_DanhSachLop d JOIN TS_HoSoThiSinh ts ON ts.ID_thi_sinh = d.ID_thi_sinh LEFT JOIN TS_HoSoThiSinh_ChuyenNganh cn ON cn.ID_thi_sinh = ts.ID_thi_sinh
WHERE IFNULL(d.Huy_dang_ky, 0) = 0 AND (@ID_chuyen_nganh = 0 OR cn.ID_chuyen_nganh = @ID_chuyen_nganh)
  AND ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || d.ID_lop_bskt || ',%'
GROUP BY ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten ORDER BY ts.Ma_ho_so;
