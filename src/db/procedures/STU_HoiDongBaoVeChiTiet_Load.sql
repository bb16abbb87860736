SELECT * FROM STU_HoiDongBaoVeChiTiet WHERE ID_hd = @ID_hd ORDER BY ID_hd_chi_tiet;
