SELECT dg.*, hd.ID_sv FROM STU_DanhGiaDeCuong dg JOIN STU_HoiDongDeCuong hd ON hd.ID_y_tuong_hoi_dong_de_cuong = dg.ID_y_tuong_hoi_dong_de_cuong
WHERE hd.ID_sv = @ID_sv AND hd.Loai = @Loai ORDER BY dg.ID_hoi_dong_danh_gia_de_cuong;
