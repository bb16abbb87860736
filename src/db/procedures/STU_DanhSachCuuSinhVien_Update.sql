UPDATE STU_DanhSachCuuSinhVien SET ID_sv = @ID_sv, Noi_cong_tac = @Noi_cong_tac, Chuc_vu = @Chuc_vu, Dien_thoai = @Dien_thoai, Email = @Email
WHERE ID_ds = @ID_ds;
