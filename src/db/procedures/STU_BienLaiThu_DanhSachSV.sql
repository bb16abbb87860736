SELECT DISTINCT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, 0 AS Tong_tien_thu
FROM STU_BienLaiThu b JOIN STU_HoSoSinhVien sv ON sv.ID_sv = b.ID_sv
WHERE b.Hoc_ky = @Hoc_ky AND b.Nam_hoc = @Nam_hoc
ORDER BY sv.Ma_sv;
