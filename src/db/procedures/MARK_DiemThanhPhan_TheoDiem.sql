SELECT tp.ID_diem_tp, tp.ID_thanh_phan, c.Ky_hieu, tp.Diem, c.Ty_le, c.Nhom, c.Ty_le_nhom, tp.Hoc_ky, tp.Nam_hoc, tp.Lan_thi
FROM MARK_DiemThanhPhan tp JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan WHERE tp.ID_diem = @ID_diem ORDER BY c.STT;
