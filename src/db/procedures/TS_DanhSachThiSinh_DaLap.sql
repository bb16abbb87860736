SELECT DISTINCT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, ts.Ho_dem, ts.Ten, ts.Ngay_sinh, c.So_bao_danh
FROM TS_DanhSachThiSinh ts
JOIN TS_ToChucThiChiTiet c ON c.ID_thi_sinh = ts.ID_thi_sinh
WHERE ts.ID_dot_tuyen = @ID_dot_tuyen AND ts.Nhom_nganh_thi = @Nhom_nganh_thi
ORDER BY c.So_bao_danh;
