SELECT DISTINCT g.ID_giay_to, g.Ma_giay_to, g.Ten_giay_to, g.Phai_nop
FROM STU_GiayToNamHe n JOIN STU_GiayTo g ON g.ID_giay_to = n.ID_giay_to
WHERE n.Nam_nhap_hoc = @Nam_nhap_hoc
ORDER BY g.Ma_giay_to;
