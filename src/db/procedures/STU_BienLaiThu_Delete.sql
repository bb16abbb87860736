DELETE FROM STU_BienLaiThuChiTiet WHERE ID_bien_lai = @ID_bien_lai;
DELETE FROM STU_BienLaiThu WHERE ID_bien_lai = @ID_bien_lai;
