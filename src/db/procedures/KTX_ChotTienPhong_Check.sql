SELECT COUNT(*) AS So_sv_khoa FROM KTX_ChotTienPhong
WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND Khoa = 1
  AND (@ID_svs = '' OR ',' || REPLACE(@ID_svs, ' ', '') || ',' LIKE '%,' || ID_sv || ',%');
