SELECT dt.*, sv.Ma_sv, sv.Ho_ten
FROM STU_DeTaiTotNghiep dt
JOIN STU_DeTaiTotNghiep f ON f.ID_de_tai = @ID_de_tai
LEFT JOIN STU_HoSoSinhVien sv ON sv.ID_sv = dt.ID_sv
WHERE dt.ID_de_tai <> f.ID_de_tai AND LOWER(TRIM(dt.Ten_de_tai)) = LOWER(TRIM(f.Ten_de_tai))
  AND ',' || REPLACE(@ID_de_tais, ' ', '') || ',' LIKE '%,' || dt.ID_de_tai || ',%'
ORDER BY dt.ID_de_tai;
