INSERT INTO STU_DanhSachHoiThaoCapTruongChiTiet (ID_hoi_thao, Ma_cb, Ho_ten, Vai_tro) VALUES (@ID_hoi_thao, @Ma_cb, @Ho_ten, @Vai_tro);
SELECT last_insert_rowid() AS ID_hoi_thao_chi_tiet;
