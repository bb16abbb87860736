INSERT INTO STU_ChuyenDeHoiDong (Loai, ID_sv, So_quyet_dinh, Ngay_bao_ve) VALUES (@Loai, @ID_sv, @So_quyet_dinh, @Ngay_bao_ve);
