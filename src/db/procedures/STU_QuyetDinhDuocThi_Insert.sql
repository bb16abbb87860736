INSERT INTO STU_QuyetDinhDuocThi (So_qd, Ngay_qd, Hoc_ky, Nam_hoc) VALUES (@So_qd, @Ngay_qd, @Hoc_ky, @Nam_hoc);
SELECT last_insert_rowid() AS ID_qd;
