INSERT INTO STU_DanhSachCuuSinhVien (ID_sv, Noi_cong_tac, Chuc_vu, Dien_thoai, Email)
VALUES (@ID_sv, @Noi_cong_tac, @Chuc_vu, @Dien_thoai, @Email);
SELECT last_insert_rowid() AS ID_ds;
