SELECT r.ID_sv, r.Tong_diem FROM MARK_DiemRenLuyen r JOIN STU_HoSoSinhVien sv ON sv.ID_sv = r.ID_sv
WHERE r.Hoc_ky = @Hoc_ky AND r.Nam_hoc = @Nam_hoc AND ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' ORDER BY r.ID_sv;
