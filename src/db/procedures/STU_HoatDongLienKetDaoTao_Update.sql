UPDATE STU_HoatDongLienKetDaoTao SET Ten_hoat_dong = @Ten_hoat_dong, Doi_tac = @Doi_tac, Tu_ngay = @Tu_ngay, Den_ngay = @Den_ngay WHERE ID_hoat_dong = @ID_hoat_dong;
