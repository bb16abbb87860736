SELECT tp.ID_diem_tp, tp.ID_thanh_phan, c.Ky_hieu, c.Ten_thanh_phan, c.Ty_le, tp.Diem, tp.Lan_thi, tp.Hoc_ky, tp.Nam_hoc
FROM MARK_Diem d JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan
WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND (@ID_dv = '' OR d.ID_dv = @ID_dv) AND (@Hoc_ky = 0 OR tp.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR tp.Nam_hoc = @Nam_hoc) AND (@Ky_phu = 0 OR IFNULL(tp.Ky_phu, 0) = @Ky_phu)
ORDER BY c.STT, tp.Lan_thi;
