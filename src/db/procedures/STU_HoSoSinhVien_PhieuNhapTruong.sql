SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, sv.Nam_nhap_hoc, sv.Ngay_nhap_hoc, h.Ten_he, l.ID_lop, l.Ten_lop
FROM STU_HoSoSinhVien sv
LEFT JOIN dmHe h ON h.ID_he = sv.ID_he
LEFT JOIN STU_DanhSach ds ON ds.ID_sv = sv.ID_sv
LEFT JOIN STU_Lop l ON l.ID_lop = ds.ID_lop
WHERE sv.ID_sv = @ID_sv;
