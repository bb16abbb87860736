DELETE FROM STU_HoatDongLienKetDaoTaoChungChi WHERE ID_hoat_dong = @ID_hoat_dong;
