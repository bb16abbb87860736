DELETE FROM STU_QuyetDinhPhanGiaoVienChuNhiem WHERE ID_qd = @ID_qd;
