SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, sv.ID_he, h.Ten_he, sv.Noi_tinh, sv.Dien_thoai, sv.Email, sv.Ngay_nhap_hoc
FROM STU_HoSoSinhVien sv LEFT JOIN dmHe h ON h.ID_he = sv.ID_he
WHERE sv.Nam_nhap_hoc = @Nam_nhap_hoc
  AND (@Noi_tinh = -1 OR IFNULL(sv.Noi_tinh, 0) = @Noi_tinh)
  AND (@Da_nhap_hoc = -1 OR (sv.Ngay_nhap_hoc IS NOT NULL) = @Da_nhap_hoc)
ORDER BY sv.Ma_sv;
