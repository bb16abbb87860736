DELETE FROM STU_ChuyenDeDanhGia WHERE ID_chuyen_de_hoi_dong IN (SELECT ID_chuyen_de_hoi_dong FROM STU_ChuyenDeHoiDong WHERE ID_chuyen_de_hoi_dong = @ID_chuyen_de_hoi_dong AND Loai = @Loai);
DELETE FROM STU_ChuyenDeHoiDong WHERE ID_chuyen_de_hoi_dong = @ID_chuyen_de_hoi_dong AND Loai = @Loai;
