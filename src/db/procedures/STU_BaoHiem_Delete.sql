DELETE FROM STU_BaoHiem WHERE ID_sv = @ID_sv AND Nam_hoc = @Nam_hoc;
