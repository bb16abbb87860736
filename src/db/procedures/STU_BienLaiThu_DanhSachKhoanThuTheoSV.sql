SELECT b.ID_sv, c.ID_thu_chi, SUM(c.So_tien) AS So_tien_thu
FROM STU_BienLaiThu b JOIN STU_BienLaiThuChiTiet c ON c.ID_bien_lai = b.ID_bien_lai
WHERE b.Hoc_ky = @Hoc_ky AND b.Nam_hoc = @Nam_hoc
GROUP BY b.ID_sv, c.ID_thu_chi;
