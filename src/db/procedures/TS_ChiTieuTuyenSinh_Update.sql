UPDATE TS_ChiTieuTuyenSinh SET Nam_tuyen_sinh = @Nam_tuyen_sinh, ID_nganh = @ID_nganh, Chi_tieu = @Chi_tieu, Ghi_chu = @Ghi_chu WHERE Id_chi_tieu = @Id_chi_tieu AND Thac_si = @Thac_si;
