DELETE FROM TS_ChiTieuNganh WHERE ID_chi_tieu = @ID_chi_tieu;
