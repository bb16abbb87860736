SELECT h.*, l.Ten_lop FROM STU_DanhSachHoiDongPhanBien h LEFT JOIN STU_Lop l ON l.ID_lop = h.ID_lop
WHERE h.Lan = @Lan AND ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || h.ID_lop || ',%'
ORDER BY l.Ten_lop, h.ID_hoi_dong;
