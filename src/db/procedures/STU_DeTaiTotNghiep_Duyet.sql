UPDATE STU_DeTaiTotNghiep SET Duyet = @Duyet, Yeu_cau_doi_ten = @Yeu_cau_doi_ten
WHERE ',' || REPLACE(@ID_de_tais, ' ', '') || ',' LIKE '%,' || ID_de_tai || ',%';
