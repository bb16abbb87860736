SELECT x.ID_van_bang, x.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, x.So_hieu_van_bang, x.Don_vi_yeu_cau, x.Ngay_xac_minh, x.Ket_qua
FROM STU_XacMinhVanBang x
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = x.ID_sv
JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY x.Ngay_xac_minh, sv.Ma_sv;
