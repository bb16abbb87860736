SELECT kq.*, sv.Ma_sv, sv.Ho_ten, l.Ten_lop
FROM STU_KetQuaRaSoat kq
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = kq.ID_sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY sv.Ma_sv, kq.ID;
