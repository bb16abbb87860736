DELETE FROM STU_DanhSachHoiDongPhanBienChiTiet WHERE ID_hoi_dong = @ID_hoi_dong;
