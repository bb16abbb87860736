SELECT tv.ID, sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, tv.Ngay_nop, tv.Ghi_chu
FROM STU_HoSoSinhVien sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
JOIN STU_NopThuVien tv ON tv.ID_sv = sv.ID_sv
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY l.Ten_lop, sv.Ma_sv;
