DELETE FROM STU_DanhGiaBaoVeTruong WHERE ID_hoi_dong_bao_ve_truong IN (SELECT ID_hoi_dong_bao_ve_truong FROM STU_HoiDongBaoVeTruong WHERE ID_hoi_dong_bao_ve_truong = @ID_hoi_dong_bao_ve_truong AND Loai = @Loai);
DELETE FROM STU_HoiDongBaoVeTruong WHERE ID_hoi_dong_bao_ve_truong = @ID_hoi_dong_bao_ve_truong AND Loai = @Loai;
