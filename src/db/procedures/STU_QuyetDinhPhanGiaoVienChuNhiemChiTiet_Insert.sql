INSERT INTO STU_QuyetDinhPhanGiaoVienChuNhiemChiTiet (ID_qd, ID_lop, ID_cb, Ho_ten_gv) VALUES (@ID_qd, @ID_lop, @ID_cb, @Ho_ten_gv);
