SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, sv.Gioi_tinh, t.ID_the_sv, t.Ngay_cap_the_sv, t.Xin_cap_lai_the_sv, t.Ngay_xin_cap_lai_the_sv
FROM STU_HoSoSinhVien sv
LEFT JOIN STU_TheSinhVien t ON t.ID_sv = sv.ID_sv
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY sv.Ma_sv;
