DELETE FROM STU_DanhGiaBaoVeCoSo WHERE Id_hoi_dong_bao_ve_co_so IN (SELECT Id_hoi_dong_bao_ve_co_so FROM STU_HoiDongBaoVeCoSo WHERE Id_hoi_dong_bao_ve_co_so = @Id_hoi_dong_bao_ve_co_so AND Loai = @Loai);
DELETE FROM STU_HoiDongBaoVeCoSo WHERE Id_hoi_dong_bao_ve_co_so = @Id_hoi_dong_bao_ve_co_so AND Loai = @Loai;
