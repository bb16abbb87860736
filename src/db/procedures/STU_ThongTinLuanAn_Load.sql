SELECT la.*, sv.Ma_sv, sv.Ho_ten
FROM STU_ThongTinLuanAn la LEFT JOIN STU_HoSoSinhVien sv ON sv.ID_sv = la.ID_sv
WHERE la.ID_luan_an = @ID_luan_an OR la.ID_luan_an_y_tuong = @ID_luan_an_y_tuong OR la.ID_sv = @ID_sv
ORDER BY la.ID_luan_an;
