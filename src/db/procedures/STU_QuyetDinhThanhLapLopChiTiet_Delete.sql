DELETE FROM STU_QuyetDinhThanhLapLopChiTiet WHERE ID_qd = @ID_qd AND ID_sv = @ID_sv;
