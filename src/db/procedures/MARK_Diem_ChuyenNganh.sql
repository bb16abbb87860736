SELECT COUNT(*) FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE d.ID_sv = @ID_sv AND d.Hoc_ky = @Hoc_ky AND d.Nam_hoc = @Nam_hoc AND d.ID_dt = l.ID_dt;
