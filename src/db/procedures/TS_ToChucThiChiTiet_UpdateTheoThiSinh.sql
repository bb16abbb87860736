UPDATE TS_ToChucThiChiTiet SET So_bao_danh = @So_bao_danh, So_bao_danh_so = @So_bao_danh_so WHERE ID_thi_sinh = @ID_thi_sinh;
