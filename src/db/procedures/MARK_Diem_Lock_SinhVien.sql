UPDATE MARK_DiemThi SET Locked = @Locked WHERE (@Lan_thi = 0 OR Lan_thi = @Lan_thi) AND ID_diem IN (SELECT ID_diem FROM MARK_Diem WHERE ID_sv = @ID_sv AND ID_mon = @ID_mon);
UPDATE MARK_DiemThanhPhan SET Locked = @Locked WHERE ID_diem IN (SELECT ID_diem FROM MARK_Diem WHERE ID_sv = @ID_sv AND ID_mon = @ID_mon);
