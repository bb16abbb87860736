SELECT y.ID_yeu_cau, y.ID_phong_ktx, y.ID_thiet_bi, b.Ten_thiet_bi, y.Ngay_yeu_cau, y.Noi_dung, y.Da_sua
FROM KTX_ThietBiPhong_YeuCauSua y LEFT JOIN KTX_ThietBi b ON b.ID_thiet_bi = y.ID_thiet_bi
WHERE y.ID_phong_ktx = @ID_phong_ktx
ORDER BY y.Ngay_yeu_cau, y.ID_yeu_cau;
