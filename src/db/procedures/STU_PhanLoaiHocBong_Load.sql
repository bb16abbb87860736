SELECT p.Hoc_ky, p.Nam_hoc, p.ID_he, h.Ten_he, p.ID_xep_loai_hb, x.Ten_xep_loai, p.HB_HT, p.Phan_tram_HB
FROM STU_PhanLoaiHocBong p
LEFT JOIN dmHe h ON h.ID_he = p.ID_he
LEFT JOIN STU_XepLoaiHocBong x ON x.ID_xep_loai_hb = p.ID_xep_loai_hb
WHERE p.Hoc_ky = @Hoc_ky AND p.Nam_hoc = @Nam_hoc
ORDER BY p.ID_he, p.ID_xep_loai_hb;
