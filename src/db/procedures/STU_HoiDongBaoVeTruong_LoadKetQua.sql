SELECT hd.*, COUNT(dg.ID_hoi_dong_danh_gia_truong) AS So_danh_gia, ROUND(AVG(dg.Diem), 2) AS Diem_trung_binh
FROM STU_HoiDongBaoVeTruong hd LEFT JOIN STU_DanhGiaBaoVeTruong dg ON dg.ID_hoi_dong_bao_ve_truong = hd.ID_hoi_dong_bao_ve_truong
WHERE hd.ID_sv = @ID_sv AND hd.Loai = @Loai GROUP BY hd.ID_hoi_dong_bao_ve_truong ORDER BY hd.ID_hoi_dong_bao_ve_truong;
