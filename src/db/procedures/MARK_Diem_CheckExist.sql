SELECT ID_diem FROM MARK_Diem WHERE (@ID_dv = '' OR ID_dv = @ID_dv) AND ID_sv = @ID_sv AND ID_mon = @ID_mon AND ID_dt = @ID_dt;
