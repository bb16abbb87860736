SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, l.ID_he, tn.So_quyet_dinh, tn.Ngay_quyet_dinh
FROM STU_TotNghiep tn
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = tn.ID_sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE l.ID_he = @ID_he AND CAST(strftime('%m', tn.Ngay_quyet_dinh) AS INT) = @Thang AND CAST(strftime('%Y', tn.Ngay_quyet_dinh) AS INT) = @Nam
ORDER BY l.Ten_lop, sv.Ma_sv;
