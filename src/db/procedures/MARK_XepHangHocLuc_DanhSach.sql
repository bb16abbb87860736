SELECT ID_xep_hang, Xep_hang, Tu_diem, Den_diem FROM MARK_XepHangHocLuc ORDER BY Tu_diem;
