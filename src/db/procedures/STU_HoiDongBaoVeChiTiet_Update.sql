UPDATE STU_HoiDongBaoVeChiTiet SET Ma_cb = @Ma_cb, Ho_ten = @Ho_ten, Chuc_vu = @Chuc_vu WHERE ID_hd_chi_tiet = @ID_hd_chi_tiet;
