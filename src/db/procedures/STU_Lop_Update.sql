UPDATE STU_Lop SET Ten_lop = @Ten_lop, ID_he = @ID_he, ID_khoa = @ID_khoa, Khoa_hoc = @Khoa_hoc, ID_chuyen_nganh = @ID_chuyen_nganh, ID_dt = @ID_dt,
    Nien_khoa = @Nien_khoa, Tinh_chat = @Tinh_chat, Lop_chuyen_nganh = @Lop_chuyen_nganh, Lop_hanh_chinh = @Lop_hanh_chinh
WHERE ID_lop = @ID_lop;
