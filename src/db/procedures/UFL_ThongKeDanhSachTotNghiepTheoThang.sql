SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, l.ID_he, tn.So_QD AS So_quyet_dinh, tn.Ngay_QD AS Ngay_quyet_dinh
FROM MARK_XetTotNghiep tn
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = tn.ID_sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE tn.Dat_tot_nghiep = 1 AND CAST(strftime('%m', tn.Ngay_QD) AS INT) = @Thang AND CAST(strftime('%Y', tn.Ngay_QD) AS INT) = @Nam
ORDER BY l.Ten_lop, sv.Ma_sv;
