UPDATE STU_ChuyenDeDanhGia SET Nguoi_danh_gia = @Nguoi_danh_gia, Diem = @Diem, Nhan_xet = @Nhan_xet
WHERE ID_chuyen_de_danh_gia = @ID_chuyen_de_danh_gia AND ID_chuyen_de_hoi_dong IN (SELECT ID_chuyen_de_hoi_dong FROM STU_ChuyenDeHoiDong WHERE Loai = @Loai);
