INSERT INTO STU_DanhSachHoiDongDeTai (ID_de_tai, ID_hoi_dong) VALUES (@ID_de_tai, @ID_hoi_dong);
SELECT last_insert_rowid() AS ID_hoi_dong_de_tai;
