SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, l.Nien_khoa, l.ID_dt FROM STU_HoSoSinhVien sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop WHERE sv.ID_sv = @ID_sv;
