DELETE FROM STU_LuanAnYTuong WHERE ID_luan_an_y_tuong = @ID_luan_an_y_tuong;
