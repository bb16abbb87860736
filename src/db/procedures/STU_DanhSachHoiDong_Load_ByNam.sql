SELECT h.*, l.Ten_lop FROM STU_DanhSachHoiDong h LEFT JOIN STU_Lop l ON l.ID_lop = h.ID_lop
WHERE h.Nam = @Nam AND h.Lan = CAST(@Lan AS INT) AND h.isThacSy = @isThacSy
ORDER BY h.ID_hoi_dong;
