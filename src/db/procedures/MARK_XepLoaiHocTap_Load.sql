SELECT ID_xep_loai, Xep_loai, Tu_diem, Den_diem FROM MARK_XepLoaiHocTap ORDER BY ID_xep_loai;
