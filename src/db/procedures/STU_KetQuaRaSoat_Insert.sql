INSERT INTO STU_KetQuaRaSoat (ID_sv, Ket_qua, Ngay_ra_soat) VALUES (@ID_sv, @Ket_qua, @Ngay_ra_soat);
SELECT last_insert_rowid() AS ID;
