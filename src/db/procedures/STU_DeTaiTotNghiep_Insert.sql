INSERT INTO STU_DeTaiTotNghiep (ID_sv, Ten_de_tai, Ma_cb, Nam_hoc, Lan_xet, Duyet, Yeu_cau_doi_ten) VALUES (@ID_sv, @Ten_de_tai, @Ma_cb, @Nam_hoc, @Lan_xet, 0, 0);
SELECT last_insert_rowid() AS ID_de_tai;
