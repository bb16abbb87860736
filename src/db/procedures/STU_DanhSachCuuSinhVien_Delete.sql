DELETE FROM STU_DanhSachCuuSinhVien WHERE ID_ds = @ID_ds;
