INSERT INTO STU_GiayToIn (ID_sv, Ten_giay_in, So_luong) VALUES (@ID_sv, @Ten_giay_in, @So_luong);
