UPDATE STU_DanhSach SET ID_lop = @ID_lop WHERE ID_sv = @ID_sv;
