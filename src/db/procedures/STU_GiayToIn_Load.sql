SELECT g.ID_sv, g.Ten_giay_in, SUM(g.So_luong) AS So_luong
FROM STU_GiayToIn g JOIN STU_HoSoSinhVien sv ON sv.ID_sv = g.ID_sv
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
GROUP BY g.ID_sv, g.Ten_giay_in
ORDER BY g.ID_sv, g.Ten_giay_in;
