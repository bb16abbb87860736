INSERT INTO STU_DanhGiaBaoVeTruong (ID_hoi_dong_bao_ve_truong, Nguoi_danh_gia, Diem, Nhan_xet)
SELECT ID_hoi_dong_bao_ve_truong, @Nguoi_danh_gia, @Diem, @Nhan_xet FROM STU_HoiDongBaoVeTruong WHERE ID_hoi_dong_bao_ve_truong = @ID_hoi_dong_bao_ve_truong AND Loai = @Loai;
