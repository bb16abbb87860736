INSERT INTO TS_ChiTieuNganh (ID_nganh, Nam_tuyen_sinh, Chi_tieu) VALUES (@ID_nganh, @Nam_tuyen_sinh, @Chi_tieu);
SELECT last_insert_rowid() AS ID_chi_tieu;
