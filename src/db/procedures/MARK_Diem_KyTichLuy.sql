SELECT DISTINCT d.Hoc_ky, d.Nam_hoc FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv AND t.TBCMH >= 4 ORDER BY d.Nam_hoc, d.Hoc_ky;
