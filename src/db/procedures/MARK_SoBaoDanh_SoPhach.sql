SELECT t.So_bao_danh, t.So_phach FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem
WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND t.Lan_thi = @Lan_thi AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc;
