DELETE FROM KTX_ChotTienDienNuoc WHERE Khoa = 0
    AND Thang = CAST(strftime('%m', @Ngay_chot) AS INT) AND Nam = CAST(strftime('%Y', @Ngay_chot) AS INT);
INSERT INTO KTX_ChotTienDienNuoc (ID_phong_ktx, Thang, Nam, Ngay_chot, Tien_dien, Tien_nuoc, Khoa)
SELECT ID_phong_ktx, CAST(strftime('%m', @Ngay_chot) AS INT), CAST(strftime('%Y', @Ngay_chot) AS INT), @Ngay_chot,
       SUM(Tien_dien), SUM(Tien_nuoc), 0
FROM KTX_DienNuoc
WHERE strftime('%Y-%m', Ngay_ghi) = strftime('%Y-%m', @Ngay_chot) AND date(Ngay_ghi) <= date(@Ngay_chot)
  AND ID_phong_ktx NOT IN (SELECT ID_phong_ktx FROM KTX_ChotTienDienNuoc WHERE Khoa = 1
      AND Thang = CAST(strftime('%m', @Ngay_chot) AS INT) AND Nam = CAST(strftime('%Y', @Ngay_chot) AS INT))
GROUP BY ID_phong_ktx;
SELECT changes() AS So_phong;
