SELECT DISTINCT x.ID_sv FROM MARK_XetLenLop x JOIN STU_HoSoSinhVien sv ON sv.ID_sv = x.ID_sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE x.Thoi_hoc = 1 AND l.ID_he = @ID_he AND l.Khoa_hoc = @Khoa_hoc AND (@ID_chuyen_nganh = 0 OR l.ID_chuyen_nganh = @ID_chuyen_nganh);
