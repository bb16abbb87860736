INSERT INTO STU_DanhSachHoiThaoCapKhoaChiTiet (ID_hoi_thao, Ma_cb, Ho_ten, Vai_tro) VALUES (@ID_hoi_thao, @Ma_cb, @Ho_ten, @Vai_tro);
SELECT last_insert_rowid() AS ID_hoi_thao_chi_tiet;
