SELECT ID_cb, Ho_ten, SUM(Vai_tro = 'HuongDan') AS So_huong_dan, SUM(Vai_tro = 'NhanXet') AS So_nhan_xet, COUNT(*) AS So_luong
FROM STU_GioGiangHoiDong WHERE Nam_hoc = @Nam_hoc AND Loai = @Loai GROUP BY ID_cb, Ho_ten ORDER BY Ho_ten;
