INSERT INTO TS_PhongThi (ID_thi_TS, Ten_phong_thi, So_thi_sinh, So_giam_thi) VALUES (@ID_thi_TS, @Ten_phong_thi, @So_thi_sinh, @So_giam_thi);
SELECT last_insert_rowid() AS ID_phong_thi;
