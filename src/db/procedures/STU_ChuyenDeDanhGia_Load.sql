SELECT dg.*, hd.ID_sv FROM STU_ChuyenDeDanhGia dg JOIN STU_ChuyenDeHoiDong hd ON hd.ID_chuyen_de_hoi_dong = dg.ID_chuyen_de_hoi_dong
WHERE dg.ID_chuyen_de_danh_gia = @ID_chuyen_de_danh_gia AND hd.Loai = @Loai;
