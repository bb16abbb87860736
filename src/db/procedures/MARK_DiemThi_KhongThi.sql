SELECT d.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, t.Lan_thi, t.Ghi_chu FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE d.ID_mon = @ID_mon AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc AND (@Ky_dang_ky = 0 OR IFNULL(t.Ky_phu_thi, 0) = @Ky_dang_ky) AND t.Ghi_chu IN ('V', 'VC', 'K', 'I')
ORDER BY sv.Ma_sv;
