INSERT INTO STU_BienLaiThu (So_bien_lai, ID_sv, Ngay_thu, Hoc_ky, Nam_hoc, Nguoi_thu)
VALUES (@So_bien_lai, @ID_sv, @Ngay_thu, @Hoc_ky, @Nam_hoc, @Nguoi_thu);
SELECT last_insert_rowid() AS ID_bien_lai;
