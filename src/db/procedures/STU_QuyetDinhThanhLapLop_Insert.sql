INSERT INTO STU_QuyetDinhThanhLapLop (So_quyet_dinh, Ngay_quyet_dinh, ID_lop) VALUES (@So_quyet_dinh, @Ngay_quyet_dinh, @ID_lop);
SELECT last_insert_rowid() AS ID_qd;
