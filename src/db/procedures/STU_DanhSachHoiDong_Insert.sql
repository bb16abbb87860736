INSERT INTO STU_DanhSachHoiDong (Ten_hoi_dong, ID_lop, Nam, Lan, isThacSy) VALUES (@Ten_hoi_dong, @ID_lop, @Nam, @Lan, @isThacSy);
SELECT last_insert_rowid() AS ID_hoi_dong;
