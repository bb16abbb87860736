SELECT hd.ID_hoat_dong, hd.Ten_hoat_dong, hd.Doi_tac, hd.Tu_ngay, hd.Den_ngay,
  (SELECT IFNULL(SUM(cc.So_luong), 0) FROM STU_HoatDongLienKetDaoTaoChungChi cc WHERE cc.ID_hoat_dong = hd.ID_hoat_dong) AS So_chung_chi
FROM STU_HoatDongLienKetDaoTao hd ORDER BY hd.Tu_ngay, hd.ID_hoat_dong;
