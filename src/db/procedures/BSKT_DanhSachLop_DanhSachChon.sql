SELECT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, ts.Ngay_sinh FROM TS_HoSoThiSinh ts
WHERE ts.TS_DotTuyenSinh_ID = @Ky_dang_ky
  AND NOT EXISTS (SELECT 1 FROM BSKT_DanhSachLop d WHERE d.ID_thi_sinh = ts.ID_thi_sinh AND ',' || REPLACE(@ID_lop_tcs, ' ', '') || ',' LIKE '%,' || d.ID_lop_bskt || ',%')
ORDER BY ts.Ten, ts.Ho_Dem;
