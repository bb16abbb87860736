DELETE FROM STU_DanhSach WHERE ID_sv = @ID_sv AND ID_lop = @ID_lop;
