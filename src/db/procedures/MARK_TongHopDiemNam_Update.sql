UPDATE MARK_TongHopDiemNam SET ID_xep_loai = @ID_xep_loai, TBCHT_KY1 = @TBCHT_KY1, TBCHT_KY_Max = @TBCHT_KY_Max WHERE ID_sv = @ID_sv AND Nam_hoc = @Nam_hoc;
