SELECT d.ID_diem AS ID_diem_main, tp.ID_diem_tp AS ID_diem, tp.ID_thanh_phan, IFNULL(tp.Hoc_ky, d.Hoc_ky) AS Hoc_ky, IFNULL(tp.Nam_hoc, d.Nam_hoc) AS Nam_hoc,
    c.Ty_le, tp.Diem, IFNULL(tp.Locked, 0) AS Locked_TP
FROM MARK_Diem d LEFT JOIN MARK_DiemThanhPhan tp ON tp.ID_diem = d.ID_diem AND (@ID_thanh_phan = 0 OR tp.ID_thanh_phan = @ID_thanh_phan)
LEFT JOIN MARK_ThanhPhanMon c ON c.ID_thanh_phan = tp.ID_thanh_phan
WHERE d.ID_sv = @ID_sv AND d.ID_mon = @ID_mon AND (@ID_dv = '' OR d.ID_dv = @ID_dv);
