SELECT ct.ID_qd, ct.ID_lop, l.Ten_lop, ct.ID_cb, ct.Ho_ten_gv
FROM STU_QuyetDinhPhanGiaoVienChuNhiemChiTiet ct
LEFT JOIN STU_Lop l ON l.ID_lop = ct.ID_lop
WHERE ct.ID_qd = @ID_qd ORDER BY l.Ten_lop;
