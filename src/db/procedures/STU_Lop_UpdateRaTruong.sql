UPDATE STU_Lop SET Ra_truong = @Ra_truong WHERE ID_lop = @ID_lop;
