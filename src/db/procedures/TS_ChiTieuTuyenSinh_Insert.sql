INSERT INTO TS_ChiTieuTuyenSinh (Thac_si, Nam_tuyen_sinh, ID_nganh, Chi_tieu, Ghi_chu) VALUES (@Thac_si, @Nam_tuyen_sinh, @ID_nganh, @Chi_tieu, @Ghi_chu);
SELECT last_insert_rowid() AS Id_chi_tieu;
