DELETE FROM STU_DanhSachHoiThaoCapKhoa WHERE ID_hoi_thao = @ID_hoi_thao;
