UPDATE STU_ThongTinLuanAn SET ID_sv = @ID_sv, ID_luan_an_y_tuong = @ID_luan_an_y_tuong, Ten_luan_an_VN = @Ten_luan_an_VN,
    Ten_luan_an_EN = @Ten_luan_an_EN, Ma_cb1 = @Ma_cb1, Ma_cb2 = @Ma_cb2
WHERE ID_luan_an = @ID_luan_an;
