SELECT DISTINCT t.ID_thu_chi, t.Ten_thu_chi
FROM STU_BienLaiThu b
JOIN STU_BienLaiThuChiTiet c ON c.ID_bien_lai = b.ID_bien_lai
JOIN dmThuChi t ON t.ID_thu_chi = c.ID_thu_chi
WHERE b.Hoc_ky = @Hoc_ky AND b.Nam_hoc = @Nam_hoc
ORDER BY t.ID_thu_chi;
