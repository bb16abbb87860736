SELECT ID_de_tai FROM STU_DeTai WHERE ID_sv = @ID_sv;
