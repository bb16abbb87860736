UPDATE TS_ToChucThiChiTiet SET ID_phong_thi = NULL
WHERE ID_thi_TS IN (SELECT ID_thi_TS FROM TS_MonThiDot WHERE ID_dot_tuyen = @ID_dot_tuyen AND Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he);
