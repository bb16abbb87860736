DELETE FROM STU_DanhSachHoiThaoCapTruong WHERE ID_hoi_thao = @ID_hoi_thao;
