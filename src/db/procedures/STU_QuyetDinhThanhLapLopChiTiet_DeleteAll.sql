DELETE FROM STU_QuyetDinhThanhLapLopChiTiet WHERE ID_qd = @ID_qd;
