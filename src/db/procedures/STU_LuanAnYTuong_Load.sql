SELECT * FROM STU_LuanAnYTuong WHERE ID_sv = @ID_sv ORDER BY ID_luan_an_y_tuong;
