INSERT INTO STU_ThongTinLuanAn (ID_sv, ID_luan_an_y_tuong, Ten_luan_an_VN, Ten_luan_an_EN, Ma_cb1, Ma_cb2)
VALUES (@ID_sv, @ID_luan_an_y_tuong, @Ten_luan_an_VN, @Ten_luan_an_EN, @Ma_cb1, @Ma_cb2);
SELECT last_insert_rowid() AS ID_luan_an;
