SELECT ID_xep_loai, Xep_loai, Diem_chu, Diem_so, Tu_diem, Den_diem FROM MARK_DiemQuyDoi ORDER BY Tu_diem DESC;
