UPDATE MARK_DiemThanhPhan SET Locked = @Locked WHERE ID_diem = @ID_diem;
