DELETE FROM STU_DanhSachHoiDongDeCuongChiTiet WHERE ID_hoi_dong = @ID_hoi_dong;
