SELECT COUNT(*) FROM STU_KyLuat WHERE ID_sv = @ID_sv AND Muc_xu_ly >= @Muc_xu_ly;
