UPDATE STU_LuanAnYTuong SET Ma_luan_an_VN = @Ma_luan_an_VN, Ten_luan_an_VN = @Ten_luan_an_VN, Ma_luan_an_EN = @Ma_luan_an_EN,
    Ten_luan_an_EN = @Ten_luan_an_EN, Noi_dung_tom_tat = @Noi_dung_tom_tat,
    Ma_cb1 = @Ma_cb1, Ho_ten_cb1 = @Ho_ten_cb1, Don_vi_cb1 = @Don_vi_cb1, Email_cb1 = @Email_cb1, SDT_cb1 = @SDT_cb1,
    Ma_cb2 = @Ma_cb2, Ho_ten_cb2 = @Ho_ten_cb2, Don_vi_cb2 = @Don_vi_cb2, Email_cb2 = @Email_cb2, SDT_cb2 = @SDT_cb2
WHERE ID_luan_an_y_tuong = @ID_luan_an_y_tuong;
