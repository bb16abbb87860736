SELECT d.ID_sv, d.ID_mon, d.Hoc_ky, d.Nam_hoc, tp.Diem, c.Ty_le, c.Nhom, c.Ten_nhom, c.Ty_le_nhom
FROM MARK_Diem d JOIN BSKT_DangKyMon r ON r.ID_sv = d.ID_sv AND r.ID_mon = d.ID_mon AND r.Hoc_ky = d.Hoc_ky AND r.Nam_hoc = d.Nam_hoc
LEFT JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem LEFT JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND d.ID_mon = @ID_mon AND d.Hoc_ky = @Hoc_ky AND d.Nam_hoc = @Nam_hoc AND (@ID_lop_tc = 0 OR r.ID_lop_tc = @ID_lop_tc)
ORDER BY d.ID_sv;
