UPDATE TS_ToChucThiChiTiet SET So_bao_danh = @SBD
WHERE ID_thi_sinh = @ID_thi_sinh
  AND ID_thi_TS IN (SELECT ID_thi_TS FROM TS_MonThiDot WHERE Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he);
