INSERT INTO STU_ThamDinhLuanAn (ID_sv, Nguoi_tham_dinh, Ket_luan, Nhan_xet) VALUES (@ID_sv, @Nguoi_tham_dinh, @Ket_luan, @Nhan_xet);
