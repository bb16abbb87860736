DELETE FROM STU_HoiThao WHERE ID_hoi_thao = @ID_hoi_thao;
