INSERT OR IGNORE INTO STU_QuyetDinhThanhLapLopChiTiet (ID_qd, ID_sv) VALUES (@ID_qd, @ID_sv);
