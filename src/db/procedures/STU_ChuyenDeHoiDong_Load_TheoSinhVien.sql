SELECT hd.*, sv.Ma_sv, sv.Ho_ten FROM STU_ChuyenDeHoiDong hd JOIN STU_HoSoSinhVien sv ON sv.ID_sv = hd.ID_sv
WHERE hd.ID_sv = @ID_sv AND hd.Loai = @Loai ORDER BY hd.ID_chuyen_de_hoi_dong;
