INSERT INTO STU_XacMinhVanBang (ID_sv, So_hieu_van_bang, Don_vi_yeu_cau, Ngay_xac_minh, Ket_qua) VALUES (@ID_sv, @So_hieu_van_bang, @Don_vi_yeu_cau, @Ngay_xac_minh, @Ket_qua);
SELECT last_insert_rowid() AS ID_van_bang;
