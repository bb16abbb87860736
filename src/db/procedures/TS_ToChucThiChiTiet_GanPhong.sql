UPDATE TS_ToChucThiChiTiet SET Mien_thi = @Mien_thi, Ghi_chu_phong_thi = @Ghi_chu_phong_thi,
       ID_phong_thi = CASE WHEN @Mien_thi THEN NULL ELSE
           (SELECT p.ID_phong_thi FROM TS_PhongThi p
            WHERE p.ID_thi_TS = @ID_thi_TS
              AND p.So_thi_sinh > (SELECT COUNT(*) FROM TS_ToChucThiChiTiet x WHERE x.ID_phong_thi = p.ID_phong_thi AND x.ID_thi_TS_chi_tiet <> @ID_thi_TS_chi_tiet)
            ORDER BY p.ID_phong_thi LIMIT 1) END
WHERE ID_thi_TS_chi_tiet = @ID_thi_TS_chi_tiet AND ID_thi_TS = @ID_thi_TS;
