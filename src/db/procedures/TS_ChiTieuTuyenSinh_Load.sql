SELECT Id_chi_tieu, Nam_tuyen_sinh, ID_nganh, Chi_tieu, Ghi_chu FROM TS_ChiTieuTuyenSinh
WHERE Thac_si = @Thac_si AND (@Id_chi_tieu = -1 OR Id_chi_tieu = @Id_chi_tieu)
ORDER BY Nam_tuyen_sinh, ID_nganh;
