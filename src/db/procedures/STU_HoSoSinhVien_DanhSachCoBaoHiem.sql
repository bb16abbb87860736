SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.ID_lop, l.Ten_lop, bh.So_the_BHYT, bh.Mua_tai_truong, bh.Dac_biet
FROM STU_HoSoSinhVien sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
JOIN STU_BaoHiem bh ON bh.ID_sv = sv.ID_sv AND bh.Nam_hoc = @Nam_hoc AND bh.Co_BHYT = 1
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY l.Ten_lop, sv.Ma_sv;
