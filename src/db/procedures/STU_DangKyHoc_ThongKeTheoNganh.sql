SELECT d.ID_nganh, COUNT(*) AS So_sv
FROM STU_DangKyHoc d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv
WHERE sv.Nam_nhap_hoc = @Nam_nhap_hoc
  AND (date(@Tu_ngay) = '0001-01-01' OR date(d.Ngay_dang_ky) >= date(@Tu_ngay))
  AND (date(@Den_ngay) = '0001-01-01' OR date(d.Ngay_dang_ky) <= date(@Den_ngay))
GROUP BY d.ID_nganh
ORDER BY d.ID_nganh;
