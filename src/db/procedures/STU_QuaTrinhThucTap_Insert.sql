INSERT INTO STU_QuaTrinhThucTap (ID_sv, Noi_thuc_tap, Tu_ngay, Den_ngay, Ghi_chu) VALUES (@ID_sv, @Noi_thuc_tap, @Tu_ngay, @Den_ngay, @Ghi_chu);
SELECT last_insert_rowid() AS ID_thuc_tap;
