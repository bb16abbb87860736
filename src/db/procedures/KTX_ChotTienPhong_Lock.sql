UPDATE KTX_ChotTienPhong SET Khoa = @isLock
WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND (@ID_svs = '' OR ',' || REPLACE(@ID_svs, ' ', '') || ',' LIKE '%,' || ID_sv || ',%');
