SELECT ID_sv, Ly_do FROM STU_NoKhac WHERE ID_sv = @ID_sv;
