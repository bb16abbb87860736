UPDATE TS_ToChucThiChiTiet SET Mien_thi = @Mien_thi, Ghi_chu_phong_thi = @Ghi_chu_phong_thi,
       ID_phong_thi = CASE WHEN @Mien_thi THEN NULL ELSE ID_phong_thi END
WHERE ID_thi_TS_chi_tiet = @ID_thi_TS_chi_tiet AND ID_thi_TS = @ID_thi_TS;
