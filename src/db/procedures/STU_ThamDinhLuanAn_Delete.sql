DELETE FROM STU_ThamDinhLuanAn WHERE ID_tham_dinh = @ID_tham_dinh;
