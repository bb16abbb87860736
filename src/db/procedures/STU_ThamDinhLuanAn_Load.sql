SELECT * FROM STU_ThamDinhLuanAn WHERE ID_sv = @ID_sv ORDER BY ID_tham_dinh;
