SELECT l.ID_lop, l.Ten_lop, COUNT(s.ID_sv) AS Tong_so FROM STU_Lop l LEFT JOIN STU_HoSoSinhVien s ON s.ID_lop = l.ID_lop
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || l.ID_lop || ',%' GROUP BY l.ID_lop, l.Ten_lop ORDER BY l.ID_lop;
