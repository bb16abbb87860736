SELECT CASE WHEN EXISTS (SELECT 1 FROM KTX_ChotTienDienNuoc WHERE Khoa = 1
    AND Thang = CAST(strftime('%m', @Ngay_chot) AS INT) AND Nam = CAST(strftime('%Y', @Ngay_chot) AS INT)) THEN 1 ELSE 0 END AS Trang_thai;
