UPDATE STU_HoiDongThayDoiTenDeTai SET Ten_hoi_dong = @Ten_hoi_dong, ID_de_tai = @ID_de_tai, Ten_de_tai_moi = @Ten_de_tai_moi WHERE ID_hoi_dong = @ID_hoi_dong;
