SELECT IFNULL(MAX(CAST(SUBSTR(c.So_bao_danh, -@Length) AS INTEGER)), 0) AS SBD_Max
FROM TS_ToChucThiChiTiet c
JOIN TS_DanhSachThiSinh ts ON ts.ID_thi_sinh = c.ID_thi_sinh
WHERE ts.ID_dot_tuyen = @ID_dot_tuyen AND ts.Nhom_nganh_thi = @Nhom_nganh_thi;
