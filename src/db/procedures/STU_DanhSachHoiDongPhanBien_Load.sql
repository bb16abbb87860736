SELECT h.*, l.Ten_lop FROM STU_DanhSachHoiDongPhanBien h LEFT JOIN STU_Lop l ON l.ID_lop = h.ID_lop WHERE h.ID_hoi_dong = @ID_hoi_dong;
