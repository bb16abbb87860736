SELECT d.ID_sv, d.ID_mon, tp.ID_thanh_phan, tp.Hoc_ky, tp.Nam_hoc, tp.Diem, c.Ty_le, c.Nhom, IFNULL(c.Ten_nhom, '') AS Ten_nhom, c.Ty_le_nhom
FROM MARK_Diem d JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND d.ID_mon = @ID_mon AND tp.Hoc_ky = @Hoc_ky AND tp.Nam_hoc = @Nam_hoc AND tp.Diem IS NOT NULL
ORDER BY d.ID_sv, c.STT;
