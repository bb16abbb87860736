SELECT ID_xep_hang, Xep_hang, Tu_diem, Den_diem FROM MARK_XepHangTotNghiep WHERE Thang_diem = 4 ORDER BY Tu_diem;
