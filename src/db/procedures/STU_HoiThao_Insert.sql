INSERT INTO STU_HoiThao (ID_sv, Ten_hoi_thao, Ngay_to_chuc) VALUES (@ID_sv, @Ten_hoi_thao, @Ngay_to_chuc);
