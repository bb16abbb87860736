INSERT INTO KTX_ThietBiPhong (ID_phong_ktx, ID_thiet_bi, So_luong) VALUES (@ID_phong_ktx, @ID_thiet_bi, @So_luong);
