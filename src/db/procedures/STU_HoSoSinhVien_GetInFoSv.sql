SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, sv.Ngay_sinh, l.* FROM STU_HoSoSinhVien sv JOIN STU_vLop l ON l.ID_lop = sv.ID_lop WHERE sv.ID_sv = @ID_sv;
