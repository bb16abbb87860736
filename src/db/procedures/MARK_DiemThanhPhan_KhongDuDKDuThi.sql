SELECT d.ID_sv, sv.Ma_sv, sv.Ho_ten, d.ID_mon, SUM(tp.Diem * c.Ty_le) / NULLIF(SUM(c.Ty_le), 0) AS TBCBP
FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND d.ID_mon = @ID_mon AND tp.Hoc_ky = @Hoc_ky AND tp.Nam_hoc = @Nam_hoc
GROUP BY d.ID_sv HAVING MIN(tp.Diem) = 0 ORDER BY sv.Ma_sv;
