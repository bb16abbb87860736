SELECT DISTINCT x.ID_thanh_phan, x.Ty_le FROM MARK_ThanhPhanMon_Lop x JOIN STU_Lop l ON l.ID_lop = x.ID_lop
WHERE (@ID_dv = '' OR x.ID_dv = @ID_dv) AND x.Hoc_ky = @Hoc_ky AND x.Nam_hoc = @Nam_hoc AND x.ID_mon = @ID_mon AND l.ID_dt = @ID_dt;
