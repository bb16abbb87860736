UPDATE STU_DanhSachHoiDongDeCuong SET Ten_hoi_dong = @Ten_hoi_dong, ID_lop = @ID_lop, Lan = @Lan WHERE ID_hoi_dong = @ID_hoi_dong;
