SELECT ID_xep_hang, Xep_hang, Tu_diem, Den_diem, ThongTu_QuyChe FROM MARK_XepLoaiChungChi ORDER BY Tu_diem;
