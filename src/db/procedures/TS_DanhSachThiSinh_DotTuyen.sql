SELECT ts.*, tt.Ten_tinh, h.Ten_huyen, cn.Chuyen_nganh, dd.Ten_dia_diem_thi, d.Nam_tuyen_sinh, d.ID_he
FROM TS_DanhSachThiSinh ts
LEFT JOIN STU_Tinh tt ON tt.Ma_tinh = ts.Ma_tinh_tt
LEFT JOIN STU_Huyen h ON h.Ma_huyen = ts.Ma_huyen_tt
LEFT JOIN STU_ChuyenNganh cn ON cn.ID_chuyen_nganh = ts.ID_chuyen_nganh
LEFT JOIN TS_DiaDiemThi dd ON dd.ID_dia_diem_thi = ts.ID_dia_diem_thi
LEFT JOIN TS_DotTuyen d ON d.ID_dot_tuyen = ts.ID_dot_tuyen
WHERE ts.ID_dot_tuyen = @ID_dot_tuyen AND ts.Nhom_nganh_thi = @Nhom_nganh_thi
ORDER BY ts.ID_thi_sinh;
