SELECT COUNT(*) FROM MARK_DiemDanh WHERE ID_diem = @ID_diem AND Hoc_ky = @Hoc_ky_DD AND Nam_hoc = @Nam_hoc_DD AND IFNULL(Ky_phu, 0) = @Ky_phu_DD;
