INSERT INTO MARK_ToChucThiNienCheChiTiet (ID_thi, ID_phong, ID_giao_vien, Ghi_chu) VALUES (@ID_thi, @ID_phong, @ID_giao_vien, @Ghi_chu);
