INSERT INTO STU_DanhSachHoiThaoCapKhoa (Ten_hoi_thao, ID_lop, Lan) VALUES (@Ten_hoi_thao, @ID_lop, @Lan);
SELECT last_insert_rowid() AS ID_hoi_thao;
