UPDATE STU_HoiThao SET ID_sv = @ID_sv, Ten_hoi_thao = @Ten_hoi_thao, Ngay_to_chuc = @Ngay_to_chuc WHERE ID_hoi_thao = @ID_hoi_thao;
