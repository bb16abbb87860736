INSERT INTO STU_DanhSachHoiDongPhanBien (Ten_hoi_dong, ID_lop, Lan) VALUES (@Ten_hoi_dong, @ID_lop, @Lan);
SELECT last_insert_rowid() AS ID_hoi_dong;
