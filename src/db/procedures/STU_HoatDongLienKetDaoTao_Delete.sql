DELETE FROM STU_HoatDongLienKetDaoTao WHERE ID_hoat_dong = @ID_hoat_dong;
