UPDATE STU_DanhGiaBaoVeCoSo SET Nguoi_danh_gia = @Nguoi_danh_gia, Diem = @Diem, Nhan_xet = @Nhan_xet
WHERE Id_danh_gia_bao_ve_co_so = @Id_danh_gia_bao_ve_co_so AND Id_hoi_dong_bao_ve_co_so IN (SELECT Id_hoi_dong_bao_ve_co_so FROM STU_HoiDongBaoVeCoSo WHERE Loai = @Loai);
