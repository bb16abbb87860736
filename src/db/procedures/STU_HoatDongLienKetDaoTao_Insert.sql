INSERT INTO STU_HoatDongLienKetDaoTao (Ten_hoat_dong, Doi_tac, Tu_ngay, Den_ngay) VALUES (@Ten_hoat_dong, @Doi_tac, @Tu_ngay, @Den_ngay);
SELECT last_insert_rowid() AS ID_hoat_dong;
