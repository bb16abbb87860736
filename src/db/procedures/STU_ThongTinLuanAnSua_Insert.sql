INSERT INTO STU_ThongTinLuanAnSua (ID_luan_an, Loai, Ten_luan_an_VN, Ten_luan_an_EN, Ma_cb1, Ma_cb2, Ly_do, Ngay_de_nghi)
VALUES (@ID_luan_an, @Loai, @Ten_luan_an_VN, @Ten_luan_an_EN, @Ma_cb1, @Ma_cb2, @Ly_do, datetime('now', 'localtime'));
