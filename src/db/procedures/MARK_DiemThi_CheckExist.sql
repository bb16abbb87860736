SELECT COUNT(*) FROM MARK_DiemThi WHERE ID_diem = @ID_diem AND Lan_thi = @Lan_thi AND Hoc_ky_thi = @Hoc_ky_thi AND Nam_hoc_thi = @Nam_hoc_thi AND IFNULL(Ky_phu_thi, 0) = @Ky_dang_ky;
