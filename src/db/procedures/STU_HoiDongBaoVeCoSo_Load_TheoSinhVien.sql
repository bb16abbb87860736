SELECT hd.*, sv.Ma_sv, sv.Ho_ten FROM STU_HoiDongBaoVeCoSo hd JOIN STU_HoSoSinhVien sv ON sv.ID_sv = hd.ID_sv
WHERE hd.ID_sv = @ID_sv AND hd.Loai = @Loai ORDER BY hd.Id_hoi_dong_bao_ve_co_so;
