DELETE FROM STU_DanhSachHoiThaoCapTruongChiTiet WHERE ID_hoi_thao = @ID_hoi_thao;
