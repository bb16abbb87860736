SELECT * FROM STU_HoiDongBaoVeCoSo WHERE ID_sv = @ID_sv AND Loai = @Loai ORDER BY Id_hoi_dong_bao_ve_co_so;
