SELECT ct.ID_qd, sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh
FROM STU_QuyetDinhThanhLapLopChiTiet ct
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = ct.ID_sv
WHERE ct.ID_qd = @ID_qd ORDER BY sv.Ma_sv;
