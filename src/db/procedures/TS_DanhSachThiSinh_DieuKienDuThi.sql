SELECT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, ts.Ho_dem, ts.Ten, ts.Ngay_sinh, ts.ID_gioi_tinh, ts.CMND,
       ts.ID_chuyen_nganh, cn.Chuyen_nganh, ts.KhongDu_DKDT, ts.Ly_do_KhongDuDieuKien_DuThi
FROM TS_DanhSachThiSinh ts
LEFT JOIN STU_ChuyenNganh cn ON cn.ID_chuyen_nganh = ts.ID_chuyen_nganh
WHERE ts.ID_dot_tuyen = @ID_dot_tuyen AND ts.Nhom_nganh_thi = @Nhom_nganh_thi AND IFNULL(ts.KhongDu_DKDT, 0) = @KhongDu_DKDT
ORDER BY ts.Ten, ts.Ho_dem;
