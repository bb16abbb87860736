SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, l.ID_lop, l.Ten_lop
FROM STU_HoSoSinhVien sv
LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE sv.ID_sv = @ID_sv;
