SELECT MAX(tp.Diem) = 0 FROM MARK_DiemThanhPhan tp JOIN MARK_Diem d ON d.ID_diem = tp.ID_diem WHERE d.ID_sv = @ID_sv;
