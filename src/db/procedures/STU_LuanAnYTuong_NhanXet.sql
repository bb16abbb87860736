UPDATE STU_LuanAnYTuong SET Nhan_xet_y_tuong = @Nhan_xet_y_tuong, Duyet = @Duyet WHERE ID_luan_an_y_tuong = @ID_luan_an_y_tuong;
