SELECT ID_luan_an_y_tuong FROM STU_LuanAnYTuong
WHERE ID_luan_an_y_tuong = @ID_luan_an_y_tuong AND (@ID_sv IS NULL OR ID_sv = @ID_sv);
