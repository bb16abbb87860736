UPDATE STU_DanhSachHoiDong SET Ten_hoi_dong = @Ten_hoi_dong, ID_lop = @ID_lop, Nam = @Nam, Lan = @Lan, isThacSy = @isThacSy WHERE ID_hoi_dong = @ID_hoi_dong;
