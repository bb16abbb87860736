SELECT EXISTS (SELECT 1 FROM STU_ChuyenDeDanhGia dg JOIN STU_ChuyenDeHoiDong hd ON hd.ID_chuyen_de_hoi_dong = dg.ID_chuyen_de_hoi_dong WHERE hd.ID_sv = @ID_sv AND hd.Loai = @Loai) AS Da_danh_gia;
