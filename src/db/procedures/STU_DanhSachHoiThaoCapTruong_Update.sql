UPDATE STU_DanhSachHoiThaoCapTruong SET Ten_hoi_thao = @Ten_hoi_thao, ID_lop = @ID_lop, Lan = @Lan WHERE ID_hoi_thao = @ID_hoi_thao;
