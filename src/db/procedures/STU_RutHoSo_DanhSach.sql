SELECT r.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, l.Ten_lop, r.Nam_hoc, r.Ngay_rut, r.Ly_do
FROM STU_RutHoSo r
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = r.ID_sv
LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE r.Nam_hoc = @Nam_hoc
ORDER BY sv.Ma_sv;
