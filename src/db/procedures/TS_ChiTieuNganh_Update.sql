UPDATE TS_ChiTieuNganh SET ID_nganh = @ID_nganh, Nam_tuyen_sinh = @Nam_tuyen_sinh, Chi_tieu = @Chi_tieu WHERE ID_chi_tieu = @ID_chi_tieu;
