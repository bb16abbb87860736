SELECT t.ID_phong_ktx, t.ID_thiet_bi, b.Ten_thiet_bi, t.So_luong
FROM KTX_ThietBiPhong t JOIN KTX_ThietBi b ON b.ID_thiet_bi = t.ID_thiet_bi
WHERE t.ID_phong_ktx = @ID_phong_ktx
ORDER BY b.Ten_thiet_bi;
