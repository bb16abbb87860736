SELECT Tuan_thu, Tuan_thu_trong_dot, Nam, Nam AS Tu_nam, Nam AS Den_nam, Tu_ngay, Den_ngay FROM BSKT_KeHoachTuan WHERE Ky_dang_ky = @Ky_dang_ky ORDER BY Nam, Tuan_thu;
