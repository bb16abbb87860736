DELETE FROM STU_XacMinhVanBang WHERE ID_van_bang = @ID_van_bang;
