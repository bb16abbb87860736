SELECT l.ID_lop_bskt, l.Ten_lop_bskt, ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, d.Duyet, d.Rut_huy, d.Huy_dang_ky
FROM BSKT_DanhSachLop d JOIN BSKT_Lop l ON l.ID_lop_bskt = d.ID_lop_bskt JOIN TS_HoSoThiSinh ts ON ts.ID_thi_sinh = d.ID_thi_sinh
LEFT JOIN TS_HoSoThiSinh_ChuyenNganh cn ON cn.ID_thi_sinh = ts.ID_thi_sinh
WHERE IFNULL(l.Huy_lop, 0) = @Huy_lop AND (@ID_chuyen_nganh = 0 OR cn.ID_chuyen_nganh = @ID_chuyen_nganh)
  AND ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || l.ID_lop_bskt || ',%'
ORDER BY l.Ten_lop_bskt, ts.Ten;
