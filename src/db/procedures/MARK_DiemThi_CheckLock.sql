SELECT COUNT(*) FROM MARK_DiemThi t JOIN MARK_Diem d ON d.ID_diem = t.ID_diem
WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND (@ID_dt = 0 OR d.ID_dt = @ID_dt) AND t.Locked = 1;
