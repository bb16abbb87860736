SELECT c.ID_phong_ktx, p.Ten_phong, c.Thang, c.Nam, c.Ngay_chot, c.Tien_dien, c.Tien_nuoc,
       c.Tien_dien + c.Tien_nuoc AS Tong_tien, c.Khoa
FROM KTX_ChotTienDienNuoc c LEFT JOIN KTX_Phong p ON p.ID_phong_ktx = c.ID_phong_ktx
WHERE c.Thang = @Thang AND c.Nam = @Nam
ORDER BY p.Ten_phong;
