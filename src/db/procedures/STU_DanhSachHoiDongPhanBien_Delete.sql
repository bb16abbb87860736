DELETE FROM STU_DanhSachHoiDongPhanBien WHERE ID_hoi_dong = @ID_hoi_dong;
