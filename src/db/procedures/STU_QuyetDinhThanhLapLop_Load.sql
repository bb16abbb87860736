SELECT qd.ID_qd, qd.So_quyet_dinh, qd.Ngay_quyet_dinh, qd.ID_lop, l.Ten_lop,
  (SELECT COUNT(*) FROM STU_QuyetDinhThanhLapLopChiTiet ct WHERE ct.ID_qd = qd.ID_qd) AS So_sinh_vien
FROM STU_QuyetDinhThanhLapLop qd
LEFT JOIN STU_Lop l ON l.ID_lop = qd.ID_lop
ORDER BY qd.Ngay_quyet_dinh, qd.ID_qd;
