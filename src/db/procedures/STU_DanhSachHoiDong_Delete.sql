DELETE FROM STU_DanhSachHoiDong WHERE ID_hoi_dong = @ID_hoi_dong;
