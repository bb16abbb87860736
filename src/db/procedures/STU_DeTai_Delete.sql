DELETE FROM STU_DeTai WHERE ID_de_tai = @ID_de_tai;
