UPDATE MARK_DiemThi SET Locked_kt = @Locked WHERE ID_diem = @ID_diem AND (@Lan_thi = 0 OR Lan_thi = @Lan_thi);
