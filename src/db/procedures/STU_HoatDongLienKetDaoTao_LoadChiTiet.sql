SELECT hd.ID_hoat_dong, hd.Ten_hoat_dong, hd.Doi_tac, hd.Tu_ngay, hd.Den_ngay, cc.Ten_chung_chi, cc.So_luong
FROM STU_HoatDongLienKetDaoTao hd
LEFT JOIN STU_HoatDongLienKetDaoTaoChungChi cc ON cc.ID_hoat_dong = hd.ID_hoat_dong
WHERE hd.ID_hoat_dong = @ID_hoat_dong ORDER BY cc.Ten_chung_chi;
