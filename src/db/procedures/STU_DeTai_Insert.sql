INSERT INTO STU_DeTai (ID_sv, Ten_de_tai, Ma_cb, Dot_bao_ve, Nam_bao_ve) VALUES (@ID_sv, @Ten_de_tai, @Ma_cb, @Dot_bao_ve, @Nam_bao_ve);
SELECT last_insert_rowid() AS ID_de_tai;
