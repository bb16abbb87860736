SELECT ID_xep_loai, Xep_loai, Tu_diem, Den_diem FROM MARK_XepLoaiHocTap WHERE Thang_diem = 4 ORDER BY Tu_diem;
