DELETE FROM TS_ChiTieuTuyenSinh WHERE Id_chi_tieu = @Id_chi_tieu AND Thac_si = @Thac_si;
