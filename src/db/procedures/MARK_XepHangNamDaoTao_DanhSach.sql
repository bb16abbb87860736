SELECT ID_xep_hang, Nam_thu, Tu_tin_chi, Den_tin_chi FROM MARK_XepHangNamDaoTao ORDER BY Tu_tin_chi;
