SELECT dg.*, hd.ID_sv FROM STU_DanhGiaBaoVeTruong dg JOIN STU_HoiDongBaoVeTruong hd ON hd.ID_hoi_dong_bao_ve_truong = dg.ID_hoi_dong_bao_ve_truong
WHERE hd.ID_sv = @ID_sv AND hd.Loai = @Loai ORDER BY dg.ID_hoi_dong_danh_gia_truong;
