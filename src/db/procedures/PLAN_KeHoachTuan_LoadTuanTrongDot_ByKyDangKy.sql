SELECT Tuan_thu, Tuan_thu_trong_dot FROM PLAN_KeHoachTuan WHERE Ky_dang_ky = @Ky_dang_ky ORDER BY Tuan_thu_trong_dot;
