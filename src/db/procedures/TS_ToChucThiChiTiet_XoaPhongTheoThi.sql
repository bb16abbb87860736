UPDATE TS_ToChucThiChiTiet SET ID_phong_thi = NULL WHERE ID_thi_TS = @ID_thi_TS;
