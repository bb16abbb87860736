DELETE FROM KTX_ChotTienPhong WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Khoa = 0
  AND (@ID_svs = '' OR ',' || REPLACE(@ID_svs, ' ', '') || ',' LIKE '%,' || ID_sv || ',%');
INSERT INTO KTX_ChotTienPhong (ID_sv, ID_phong_ktx, Hoc_ky, Nam_hoc, Tu_ngay_thu, Ngay_chot, So_thang, So_tien, Khoa)
SELECT ID_sv, ID_phong_ktx, @Hoc_ky, @Nam_hoc, Tu_ngay, @Ngay_chot, So_thang, So_thang * Don_gia_thang, 0
FROM (SELECT s.ID_sv, s.ID_phong_ktx, p.Don_gia_thang, COALESCE(@Tu_ngay_thu, s.Ngay_vao) AS Tu_ngay,
             (CAST(strftime('%Y', @Ngay_chot) AS INT) - CAST(strftime('%Y', COALESCE(@Tu_ngay_thu, s.Ngay_vao)) AS INT)) * 12
             + CAST(strftime('%m', @Ngay_chot) AS INT) - CAST(strftime('%m', COALESCE(@Tu_ngay_thu, s.Ngay_vao)) AS INT) + 1 AS So_thang
      FROM KTX_SinhVienPhong s JOIN KTX_Phong p ON p.ID_phong_ktx = s.ID_phong_ktx
      WHERE s.Hoc_ky = @Hoc_ky AND s.Nam_hoc = @Nam_hoc
        AND (@ID_svs = '' OR ',' || REPLACE(@ID_svs, ' ', '') || ',' LIKE '%,' || s.ID_sv || ',%')
        AND s.ID_sv NOT IN (SELECT ID_sv FROM KTX_ChotTienPhong WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Khoa = 1));
SELECT changes() AS So_sv;
