DELETE FROM STU_DanhSachHoiThaoCapKhoaChiTiet WHERE ID_hoi_thao = @ID_hoi_thao;
