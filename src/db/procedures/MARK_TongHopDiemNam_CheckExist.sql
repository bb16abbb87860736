SELECT * FROM MARK_TongHopDiemNam WHERE ID_sv = @ID_sv AND Nam_hoc = @Nam_hoc;
