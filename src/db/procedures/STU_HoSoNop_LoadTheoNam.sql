SELECT n.ID_sv, sv.Ma_sv, sv.Ho_ten, n.ID_giay_to, g.Ten_giay_to, n.Ban_chinh, n.Ban_sao, n.Ghi_chu_nop
FROM STU_HoSoNop n
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = n.ID_sv
JOIN STU_GiayTo g ON g.ID_giay_to = n.ID_giay_to
WHERE sv.Nam_nhap_hoc = @Nam_nhap_hoc
ORDER BY sv.Ma_sv, g.Ma_giay_to;
