UPDATE MARK_DiemThi SET Locked = @Locked WHERE ID_diem = @ID_diem AND Hoc_ky_thi = @Hoc_ky_thi AND Nam_hoc_thi = @Nam_hoc_thi AND (@Lan_thi = 0 OR Lan_thi = @Lan_thi);
