SELECT COUNT(*) FROM MARK_DiemThanhPhan tp JOIN MARK_Diem d ON d.ID_diem = tp.ID_diem
WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND (@ID_dt = 0 OR d.ID_dt = @ID_dt) AND tp.Locked = 1;
