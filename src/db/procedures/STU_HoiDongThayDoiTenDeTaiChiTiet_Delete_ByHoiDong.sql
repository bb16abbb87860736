DELETE FROM STU_HoiDongThayDoiTenDeTaiChiTiet WHERE ID_hoi_dong = @ID_hoi_dong;
