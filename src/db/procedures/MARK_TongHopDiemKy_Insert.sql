INSERT INTO MARK_TongHopDiemKy (ID_sv, Hoc_ky, Nam_hoc, Ky_dang_ky, ID_xep_loai, TBCHT_KY1, TBCHT_KY_Max, So_hoc_trinh_tl)
VALUES (@ID_sv, @Hoc_ky, @Nam_hoc, @Ky_dang_ky, @ID_xep_loai, @TBCHT_KY1, @TBCHT_KY_Max, @So_hoc_trinh_tl);
