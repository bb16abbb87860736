DELETE FROM STU_DanhSachHoiDongDeCuong WHERE ID_hoi_dong = @ID_hoi_dong;
