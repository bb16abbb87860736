UPDATE STU_ThamDinhLuanAn SET ID_sv = @ID_sv, Nguoi_tham_dinh = @Nguoi_tham_dinh, Ket_luan = @Ket_luan, Nhan_xet = @Nhan_xet WHERE ID_tham_dinh = @ID_tham_dinh;
