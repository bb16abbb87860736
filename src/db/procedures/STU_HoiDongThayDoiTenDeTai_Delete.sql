DELETE FROM STU_HoiDongThayDoiTenDeTai WHERE ID_hoi_dong = @ID_hoi_dong;
