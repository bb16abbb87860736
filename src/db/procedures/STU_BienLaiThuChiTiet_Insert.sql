INSERT INTO STU_BienLaiThuChiTiet (ID_bien_lai, ID_thu_chi, So_tien) VALUES (@ID_bien_lai, @ID_thu_chi, @So_tien);
