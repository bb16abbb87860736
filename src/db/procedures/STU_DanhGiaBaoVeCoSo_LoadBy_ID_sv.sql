SELECT dg.*, hd.ID_sv FROM STU_DanhGiaBaoVeCoSo dg JOIN STU_HoiDongBaoVeCoSo hd ON hd.Id_hoi_dong_bao_ve_co_so = dg.Id_hoi_dong_bao_ve_co_so
WHERE hd.ID_sv = @ID_sv AND hd.Loai = @Loai ORDER BY dg.Id_danh_gia_bao_ve_co_so;
