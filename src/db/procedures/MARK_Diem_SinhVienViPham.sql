SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, t.Lan_thi, t.Diem_thi, t.Ghi_chu_thi
FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND d.ID_mon = @ID_mon AND (@ID_dt = 0 OR d.ID_dt = @ID_dt) AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc AND IFNULL(t.Ghi_chu_thi, '') <> ''
ORDER BY sv.Ma_sv;
