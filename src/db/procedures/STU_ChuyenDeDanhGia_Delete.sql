DELETE FROM STU_ChuyenDeDanhGia WHERE ID_chuyen_de_danh_gia = @ID_chuyen_de_danh_gia AND ID_chuyen_de_hoi_dong IN (SELECT ID_chuyen_de_hoi_dong FROM STU_ChuyenDeHoiDong WHERE Loai = @Loai);
