SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, sv.ID_he, h.Ten_he
FROM STU_HoSoSinhVien sv LEFT JOIN dmHe h ON h.ID_he = sv.ID_he
WHERE sv.Nam_nhap_hoc = @Nam_nhap_hoc AND sv.ID_he = @ID_he AND sv.Ngay_nhap_hoc IS NULL
ORDER BY sv.Ma_sv;
