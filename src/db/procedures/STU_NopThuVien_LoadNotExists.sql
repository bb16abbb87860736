SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop
FROM STU_HoSoSinhVien sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
  AND NOT EXISTS (SELECT 1 FROM STU_NopThuVien tv WHERE tv.ID_sv = sv.ID_sv)
ORDER BY l.Ten_lop, sv.Ma_sv;
