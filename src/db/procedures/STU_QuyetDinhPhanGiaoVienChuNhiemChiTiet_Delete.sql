DELETE FROM STU_QuyetDinhPhanGiaoVienChuNhiemChiTiet WHERE ID_qd = @ID_qd;
