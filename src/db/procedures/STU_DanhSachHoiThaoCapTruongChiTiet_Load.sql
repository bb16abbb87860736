SELECT * FROM STU_DanhSachHoiThaoCapTruongChiTiet WHERE ID_hoi_thao = @ID_hoi_thao ORDER BY ID_hoi_thao_chi_tiet;
