SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.ID_lop, l.Ten_lop
FROM STU_HoSoSinhVien sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
  AND NOT EXISTS (SELECT 1 FROM STU_BaoHiem bh WHERE bh.ID_sv = sv.ID_sv AND bh.Nam_hoc = @Nam_hoc AND bh.Co_BHYT = 1)
ORDER BY l.Ten_lop, sv.Ma_sv;
