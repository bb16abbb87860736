SELECT c.Id_Cccd, sv.Ho_ten, c.So_Cccd, c.Ngay_cap, c.Image_MatTruoc, c.Image_MatSau
FROM STU_QuanLyCCCD c
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = c.Id_Cccd
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY sv.Ma_sv;
