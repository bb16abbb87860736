INSERT INTO STU_DinhMucTienHocBong (PhanLoai, ID, ID_xep_loai_hb, So_tien) VALUES (@PhanLoai, @ID, @ID_xl_hb, @So_tien);
