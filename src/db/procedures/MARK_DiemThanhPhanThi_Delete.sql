DELETE FROM MARK_DiemThanhPhanThi WHERE ID_thanh_phan_thi = @ID_thanh_phan_thi AND IFNULL(Lan_thi, 0) = @Lan_thi_tp
  AND ID_diem_thi IN (SELECT ID_diem_thi FROM MARK_DiemThi WHERE ID_diem = @ID_diem AND Hoc_ky_thi = @Hoc_ky_thi AND Nam_hoc_thi = @Nam_hoc_thi
    AND Lan_thi = @Lan_thi AND IFNULL(Ky_phu_thi, 0) = @Ky_dang_ky);
