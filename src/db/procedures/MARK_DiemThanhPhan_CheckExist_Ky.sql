SELECT COUNT(*) FROM MARK_DiemThanhPhan WHERE ID_diem = @ID_diem AND ID_thanh_phan = @ID_thanh_phan AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND IFNULL(Ky_phu, 0) = @Ky_dang_ky;
