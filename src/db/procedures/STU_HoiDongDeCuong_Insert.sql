INSERT INTO STU_HoiDongDeCuong (Loai, ID_sv, So_quyet_dinh, Ngay_bao_ve) VALUES (@Loai, @ID_sv, @So_quyet_dinh, @Ngay_bao_ve);
