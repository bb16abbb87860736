INSERT INTO STU_NopThuVien (ID_sv, Ngay_nop, Ghi_chu) VALUES (@ID_sv, @Ngay_nop, @Ghi_chu);
SELECT last_insert_rowid() AS ID;
