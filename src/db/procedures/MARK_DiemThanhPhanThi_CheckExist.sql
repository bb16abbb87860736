SELECT COUNT(*) FROM MARK_DiemThanhPhanThi WHERE ID_diem_thi = @ID_diem_thi AND ID_thanh_phan_thi = @ID_thanh_phan_thi AND IFNULL(Lan_thi, 0) = @Lan_thi_tp;
