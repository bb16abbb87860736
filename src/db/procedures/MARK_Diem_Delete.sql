DELETE FROM MARK_Diem WHERE ID_diem = @ID_diem;
