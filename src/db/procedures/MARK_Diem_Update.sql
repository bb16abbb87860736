UPDATE MARK_Diem SET ID_dv = @ID_dv, ID_sv = @ID_sv, ID_mon = @ID_mon, ID_dt = @ID_dt, ID_he = @ID_he, Hoc_ky = @Hoc_ky, Nam_hoc = @Nam_hoc,
    Tinh_tich_luy = @Tinh_tich_luy, Duyet = @Duyet, ThongTu_QuyChe = @ThongTu_QuyChe WHERE ID_diem = @ID_diem;
