SELECT l.ID_lop_bskt, l.Ten_lop_bskt, l.So_sv_min, l.So_sv_max, COUNT(d.ID_thi_sinh) AS So_sv_dang_ky
FROM BSKT_Lop l LEFT JOIN BSKT_DanhSachLop d ON d.ID_lop_bskt = l.ID_lop_bskt AND IFNULL(d.Huy_dang_ky, 0) = 0
    AND (@ID_chuyen_nganh = 0 OR d.ID_thi_sinh IN (SELECT ID_thi_sinh FROM TS_HoSoThiSinh_ChuyenNganh WHERE ID_chuyen_nganh = @ID_chuyen_nganh))
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || l.ID_lop_bskt || ',%'
GROUP BY l.ID_lop_bskt, l.Ten_lop_bskt, l.So_sv_min, l.So_sv_max ORDER BY l.Ten_lop_bskt;
