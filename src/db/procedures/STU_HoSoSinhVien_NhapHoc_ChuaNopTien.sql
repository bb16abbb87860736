SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, sv.Ngay_nhap_hoc
FROM STU_HoSoSinhVien sv
WHERE sv.Nam_nhap_hoc = @Nam_nhap_hoc AND sv.Ngay_nhap_hoc IS NOT NULL
  AND NOT EXISTS (SELECT 1 FROM STU_BienLaiThu b
      JOIN STU_BienLaiThuChiTiet c ON c.ID_bien_lai = b.ID_bien_lai
      JOIN dmThuChi t ON t.ID_thu_chi = c.ID_thu_chi AND t.Nhap_hoc = 1
      WHERE b.ID_sv = sv.ID_sv)
ORDER BY sv.Ma_sv;
