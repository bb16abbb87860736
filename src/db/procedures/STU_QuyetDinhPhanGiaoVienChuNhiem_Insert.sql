INSERT INTO STU_QuyetDinhPhanGiaoVienChuNhiem (So_quyet_dinh, Ngay_quyet_dinh, Hoc_ky, Nam_hoc) VALUES (@So_quyet_dinh, @Ngay_quyet_dinh, @Hoc_ky, @Nam_hoc);
SELECT last_insert_rowid() AS ID_qd;
