SELECT l.ID_lop, l.Ten_lop, COUNT(sv.ID_sv) AS So_sv
FROM STU_Lop l
LEFT JOIN STU_DanhSach ds ON ds.ID_lop = l.ID_lop
LEFT JOIN STU_HoSoSinhVien sv ON sv.ID_sv = ds.ID_sv AND (@Nam_nhap_hoc = -1 OR sv.Nam_nhap_hoc = @Nam_nhap_hoc)
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || l.ID_lop || ',%'
GROUP BY l.ID_lop, l.Ten_lop
ORDER BY l.Ten_lop;
