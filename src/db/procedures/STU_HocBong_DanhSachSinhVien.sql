SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, sv.ID_lop, l.Ten_lop, l.ID_dt, l.ThongTu_QuyChe
FROM STU_HoSoSinhVien sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE (@ID_he = 0 OR l.ID_he = @ID_he) AND (@ID_khoa = 0 OR l.ID_khoa = @ID_khoa) AND (@Khoa_hoc = 0 OR l.Khoa_hoc = @Khoa_hoc)
  AND (@ID_chuyen_nganh = 0 OR l.ID_chuyen_nganh = @ID_chuyen_nganh) AND (@ID_lop = 0 OR sv.ID_lop = @ID_lop)
ORDER BY l.Ten_lop, sv.Ma_sv;
