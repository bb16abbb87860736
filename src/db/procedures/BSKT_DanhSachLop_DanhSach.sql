SELECT ts.ID_thi_sinh, ts.ID_gioi_tinh, ts.Ma_ho_so, ts.Ho_ten, ts.Ho_Dem, ts.Ten, ts.Ngay_sinh, CASE ts.ID_gioi_tinh WHEN 1 THEN 'Nữ' ELSE 'Nam' END AS Gioi_tinh,
    ts.Noi_sinh, tn.Chuyen_nganh AS Chuyen_nganh_tot_nghiep, tcn.ID_chuyen_nganh AS Thuoc_nganh, cn.Chuyen_nganh, l.Ten_lop_bskt AS Ten_lop_hp,
    ts.ID_thi_sinh AS ID_sv, ts.Ma_ho_so AS Ma_sv, l.Ten_lop_bskt AS Ten_lop, substr(ts.Ten, 1, 1) AS VanDau, IFNULL(ts.Ngoai_ngu, '') AS Ngoai_ngu
FROM BSKT_DanhSachLop d JOIN TS_HoSoThiSinh ts ON ts.ID_thi_sinh = d.ID_thi_sinh JOIN BSKT_Lop l ON l.ID_lop_bskt = d.ID_lop_bskt
LEFT JOIN TS_HoSoThiSinh_ChuyenNganh tcn ON tcn.ID_thi_sinh = ts.ID_thi_sinh LEFT JOIN dmChuyenNganh cn ON cn.ID_chuyen_nganh = tcn.ID_chuyen_nganh
LEFT JOIN dmChuyenNganh tn ON tn.ID_chuyen_nganh = ts.IdChuyenNganhTotNghiep
WHERE d.ID_lop_bskt = @ID_lop_bskt AND (IFNULL(d.Rut_huy, 0) = 1 OR IFNULL(d.Huy_dang_ky, 0) = 1) = (@Huy_rut = 1)
ORDER BY ts.Ten, ts.Ho_Dem;
