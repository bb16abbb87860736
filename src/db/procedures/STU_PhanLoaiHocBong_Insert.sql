INSERT INTO STU_PhanLoaiHocBong (ID_he, Hoc_ky, Nam_hoc, ID_xep_loai_hb, HB_HT, Phan_tram_HB)
VALUES (@ID_he, @Hoc_ky, @Nam_hoc, @ID_xep_loai_hb, @HB_HT, @Phan_tram_HB);
