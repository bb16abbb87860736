INSERT INTO STU_ChuyenDeDanhGia (ID_chuyen_de_hoi_dong, Nguoi_danh_gia, Diem, Nhan_xet)
SELECT ID_chuyen_de_hoi_dong, @Nguoi_danh_gia, @Diem, @Nhan_xet FROM STU_ChuyenDeHoiDong WHERE ID_chuyen_de_hoi_dong = @ID_chuyen_de_hoi_dong AND Loai = @Loai;
