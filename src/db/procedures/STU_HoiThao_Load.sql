SELECT * FROM STU_HoiThao WHERE ID_sv = @ID_sv ORDER BY Ngay_to_chuc, ID_hoi_thao;
