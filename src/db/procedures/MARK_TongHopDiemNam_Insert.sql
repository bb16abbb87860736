INSERT INTO MARK_TongHopDiemNam (ID_sv, Nam_hoc, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max) VALUES (@ID_sv, @Nam_hoc, @ID_xep_loai, @TBCHT_KY1, @TBCHT_KY_Max);
