DELETE FROM STU_HoiDongBaoVeChiTiet WHERE ID_hd_chi_tiet = @ID_hd_chi_tiet;
