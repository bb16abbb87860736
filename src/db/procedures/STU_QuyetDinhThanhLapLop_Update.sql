UPDATE STU_QuyetDinhThanhLapLop SET So_quyet_dinh = @So_quyet_dinh, Ngay_quyet_dinh = @Ngay_quyet_dinh, ID_lop = @ID_lop WHERE ID_qd = @ID_qd;
