DELETE FROM STU_ThongTinLuanAn WHERE ID_luan_an = @ID_luan_an;
