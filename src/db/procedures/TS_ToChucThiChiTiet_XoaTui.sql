UPDATE TS_ToChucThiChiTiet SET Tui_so = NULL, So_phach = NULL WHERE ID_thi_TS = @ID_thi_TS AND Tui_so = @Tui_so;
