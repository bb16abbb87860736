INSERT INTO STU_HoatDongLienKetDaoTaoChungChi (ID_hoat_dong, Ten_chung_chi, So_luong) VALUES (@ID_hoat_dong, @Ten_chung_chi, @So_luong);
