DELETE FROM TS_ToChucThiChiTiet
WHERE ID_thi_TS IN (SELECT ID_thi_TS FROM TS_MonThiDot WHERE ID_dot_tuyen = @ID_dot_tuyen AND Nam_tuyen_sinh = @Nam_tuyen_sinh AND ID_he = @ID_he)
  AND (@ID_thi_sinh = 0 OR ID_thi_sinh = @ID_thi_sinh);
