UPDATE STU_DanhGiaBaoVeTruong SET Nguoi_danh_gia = @Nguoi_danh_gia, Diem = @Diem, Nhan_xet = @Nhan_xet
WHERE ID_hoi_dong_danh_gia_truong = @ID_hoi_dong_danh_gia_truong AND ID_hoi_dong_bao_ve_truong IN (SELECT ID_hoi_dong_bao_ve_truong FROM STU_HoiDongBaoVeTruong WHERE Loai = @Loai);
