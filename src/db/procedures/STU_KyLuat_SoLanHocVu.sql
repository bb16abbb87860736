SELECT COUNT(*) FROM STU_KyLuat WHERE ID_sv = @ID_sv AND Hoc_vu = 1;
