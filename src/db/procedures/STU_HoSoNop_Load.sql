SELECT n.ID_sv, n.ID_giay_to, g.Ma_giay_to, g.Ten_giay_to, n.Ban_chinh, n.Ban_sao, n.Ghi_chu_nop
FROM STU_HoSoNop n JOIN STU_GiayTo g ON g.ID_giay_to = n.ID_giay_to
WHERE n.ID_sv = @ID_sv
ORDER BY g.Ma_giay_to;
