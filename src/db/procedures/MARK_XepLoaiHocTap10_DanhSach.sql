SELECT ID_xep_loai, Xep_loai, Tu_diem, Den_diem, ThongTu_QuyChe FROM MARK_XepLoaiHocTap WHERE Thang_diem = 10 ORDER BY Tu_diem;
