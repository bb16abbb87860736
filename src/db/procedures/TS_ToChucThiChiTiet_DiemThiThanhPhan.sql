UPDATE TS_ToChucThiChiTiet SET Diem_thi1 = @Diem_thi1, Diem_thi2 = @Diem_thi2, Mien_thi = @Mien_thi, Ghi_chu_thi = @Ghi_chu_thi
WHERE ID_thi_TS_chi_tiet = @ID_thi_TS_chi_tiet;
