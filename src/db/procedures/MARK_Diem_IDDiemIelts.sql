SELECT IFNULL(MAX(ID_diem), 0) AS ID_diem FROM MARK_Diem WHERE ID_sv = @ID_sv AND ID_mon = @ID_mon AND ID_dt = @ID_dt AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc;
