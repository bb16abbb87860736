SELECT * FROM STU_ChuyenDeHoiDong WHERE ID_chuyen_de_hoi_dong = @ID_chuyen_de_hoi_dong AND Loai = @Loai;
