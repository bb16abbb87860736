INSERT INTO STU_DanhGiaBaoVeCoSo (Id_hoi_dong_bao_ve_co_so, Nguoi_danh_gia, Diem, Nhan_xet)
SELECT Id_hoi_dong_bao_ve_co_so, @Nguoi_danh_gia, @Diem, @Nhan_xet FROM STU_HoiDongBaoVeCoSo WHERE Id_hoi_dong_bao_ve_co_so = @Id_hoi_dong_bao_ve_co_so AND Loai = @Loai;
