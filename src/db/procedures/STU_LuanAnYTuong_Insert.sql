INSERT INTO STU_LuanAnYTuong (ID_sv, Ma_luan_an_VN, Ten_luan_an_VN, Ma_luan_an_EN, Ten_luan_an_EN, Noi_dung_tom_tat,
    Ma_cb1, Ho_ten_cb1, Don_vi_cb1, Email_cb1, SDT_cb1, Ma_cb2, Ho_ten_cb2, Don_vi_cb2, Email_cb2, SDT_cb2, Duyet)
VALUES (@ID_sv, @Ma_luan_an_VN, @Ten_luan_an_VN, @Ma_luan_an_EN, @Ten_luan_an_EN, @Noi_dung_tom_tat,
    @Ma_cb1, @Ho_ten_cb1, @Don_vi_cb1, @Email_cb1, @SDT_cb1, @Ma_cb2, @Ho_ten_cb2, @Don_vi_cb2, @Email_cb2, @SDT_cb2, 0);
SELECT last_insert_rowid() AS ID_luan_an_y_tuong;
