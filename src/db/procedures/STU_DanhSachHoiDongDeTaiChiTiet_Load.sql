SELECT ct.ID_hoi_dong_de_tai_ct, dt.ID_hoi_dong_de_tai, dt.ID_de_tai, h.ID_hoi_dong, h.Ten_hoi_dong, ct.Ma_cb, tv.Ho_ten, tv.Chuc_danh,
       ct.Danh_gia, dt.Danh_gia AS Danh_gia_hoi_dong
FROM STU_DanhSachHoiDongDeTai dt
JOIN STU_DanhSachHoiDong h ON h.ID_hoi_dong = dt.ID_hoi_dong
JOIN STU_DanhSachHoiDongDeTaiChiTiet ct ON ct.ID_hoi_dong_de_tai = dt.ID_hoi_dong_de_tai
LEFT JOIN STU_DanhSachHoiDongChiTiet tv ON tv.ID_hoi_dong = h.ID_hoi_dong AND tv.Ma_cb = ct.Ma_cb
WHERE dt.ID_de_tai = @ID_de_tai AND h.Nam = @Nam AND h.Lan = @Lan
ORDER BY ct.ID_hoi_dong_de_tai_ct;
