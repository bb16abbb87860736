SELECT h.*, ct.Ma_cb, ct.Ho_ten, ct.Chuc_danh
FROM STU_HoiDongThayDoiTenDeTai h LEFT JOIN STU_HoiDongThayDoiTenDeTaiChiTiet ct ON ct.ID_hoi_dong = h.ID_hoi_dong
WHERE h.ID_hoi_dong = @ID_hoi_dong
ORDER BY ct.ID_hoi_dong_chi_tiet;
