SELECT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, COUNT(dd.Ngay) AS So_buoi, IFNULL(SUM(dd.Vang), 0) AS So_buoi_vang
FROM BSKT_DanhSachLop d JOIN TS_HoSoThiSinh ts ON ts.ID_thi_sinh = d.ID_thi_sinh
LEFT JOIN BSKT_DiemDanh dd ON dd.ID_lop_bskt = d.ID_lop_bskt AND dd.ID_thi_sinh = d.ID_thi_sinh
WHERE d.ID_lop_bskt = @ID_lop_bskt GROUP BY ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten ORDER BY ts.Ten;
