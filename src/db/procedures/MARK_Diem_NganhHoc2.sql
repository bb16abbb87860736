SELECT d.ID_diem, t.ID_diem_thi, tp.ID_diem_tp, d.ID_sv, d.ID_mon FROM MARK_Diem d LEFT JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem LEFT JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND d.ID_dt = @ID_dt AND (@ID_mon = 0 OR d.ID_mon = @ID_mon) AND (@Hoc_ky = 0 OR d.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR d.Nam_hoc = @Nam_hoc) ORDER BY d.ID_diem;
