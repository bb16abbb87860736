SELECT ID_xep_loai, Xep_loai, Diem_chu, Tu_diem, Den_diem, Tich_luy, Diem_so, ThongTu_QuyChe FROM MARK_DiemQuyDoi ORDER BY ThongTu_QuyChe, Tu_diem;
