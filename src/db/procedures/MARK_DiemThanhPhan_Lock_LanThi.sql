UPDATE MARK_DiemThanhPhan SET Locked = @Locked WHERE ID_diem = @ID_diem AND Hoc_ky = @Hoc_ky_tp AND Nam_hoc = @Nam_hoc_tp AND IFNULL(Ky_phu, 0) = @Ky_dang_ky AND IFNULL(Lan_thi, 0) = @Lan_thi;
