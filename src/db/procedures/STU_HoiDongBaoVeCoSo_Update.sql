UPDATE STU_HoiDongBaoVeCoSo SET ID_sv = @ID_sv, So_quyet_dinh = @So_quyet_dinh, Ngay_bao_ve = @Ngay_bao_ve WHERE Id_hoi_dong_bao_ve_co_so = @Id_hoi_dong_bao_ve_co_so AND Loai = @Loai;
