INSERT INTO STU_Lop (ID_lop, Ten_lop, ID_he, ID_khoa, Khoa_hoc, ID_chuyen_nganh, ID_dt, Nien_khoa, Tinh_chat, Lop_chuyen_nganh, Lop_hanh_chinh, Ra_truong)
VALUES ((SELECT IFNULL(MAX(ID_lop), 0) + 1 FROM STU_Lop), @Ten_lop, @ID_he, @ID_khoa, @Khoa_hoc, @ID_chuyen_nganh, @ID_dt, @Nien_khoa, @Tinh_chat, @Lop_chuyen_nganh, @Lop_hanh_chinh, 0);
