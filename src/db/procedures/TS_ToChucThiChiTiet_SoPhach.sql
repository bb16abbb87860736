UPDATE TS_ToChucThiChiTiet SET Tui_so = @Tui_so, So_phach = @So_phach
WHERE ID_thi_TS_chi_tiet = @ID_thi_TS_chi_tiet AND ID_thi_TS = IFNULL(@ID_thi_TS, ID_thi_TS);
