SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, t.ID_thu_chi, t.Ten_thu_chi, SUM(c.So_tien) AS So_tien_thu
FROM STU_BienLaiThu b
JOIN STU_BienLaiThuChiTiet c ON c.ID_bien_lai = b.ID_bien_lai
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = b.ID_sv
JOIN dmThuChi t ON t.ID_thu_chi = c.ID_thu_chi
WHERE b.Hoc_ky = @Hoc_ky AND b.Nam_hoc = @Nam_hoc AND c.ID_thu_chi = @ID_thu_chi
GROUP BY sv.ID_sv, sv.Ma_sv, sv.Ho_ten, t.ID_thu_chi, t.Ten_thu_chi
ORDER BY sv.Ma_sv;
