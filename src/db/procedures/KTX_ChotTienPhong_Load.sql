SELECT c.ID_sv, sv.Ma_sv, sv.Ho_ten, c.ID_phong_ktx, p.Ten_phong, c.Tu_ngay_thu, c.Ngay_chot, c.So_thang, c.So_tien, c.Khoa
FROM KTX_ChotTienPhong c
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = c.ID_sv
LEFT JOIN KTX_Phong p ON p.ID_phong_ktx = c.ID_phong_ktx
WHERE c.Hoc_ky = @Hoc_ky AND c.Nam_hoc = @Nam_hoc
ORDER BY sv.Ma_sv;
