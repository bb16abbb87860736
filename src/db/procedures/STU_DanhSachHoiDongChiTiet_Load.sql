SELECT * FROM STU_DanhSachHoiDongChiTiet WHERE ID_hoi_dong = @ID_hoi_dong ORDER BY ID_hoi_dong_chi_tiet;
