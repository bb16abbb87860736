INSERT INTO STU_TraBangTotNghiep (ID_sv, Is_ktx, Is_tai_chinh, Is_thu_vien, Mo_ta, Thoi_gian_check_tai_chinh, Thoi_gian_check_thu_vien, Thoi_gian_import_ktx)
VALUES (@ID_sv, @Is_ktx, @Is_tai_chinh, @Is_thu_vien, @Mo_ta, @Thoi_gian_check_tai_chinh, @Thoi_gian_check_thu_vien, @Thoi_gian_import_ktx);
SELECT last_insert_rowid();
