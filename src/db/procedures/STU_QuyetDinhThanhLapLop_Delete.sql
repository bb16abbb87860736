DELETE FROM STU_QuyetDinhThanhLapLop WHERE ID_qd = @ID_qd;
