DELETE FROM STU_DanhSachHoiDongChiTiet WHERE ID_hoi_dong = @ID_hoi_dong;
