INSERT INTO STU_HoiDongThayDoiTenDeTai (Ten_hoi_dong, ID_de_tai, Ten_de_tai_moi) VALUES (@Ten_hoi_dong, @ID_de_tai, @Ten_de_tai_moi);
SELECT last_insert_rowid() AS ID_hoi_dong;
