SELECT dt.*, sv.Ma_sv, sv.Ho_ten, l.Ten_lop
FROM STU_DeTai dt
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = dt.ID_sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY l.Ten_lop, sv.Ma_sv;
