SELECT h.*, l.Ten_lop FROM STU_DanhSachHoiThaoCapKhoa h LEFT JOIN STU_Lop l ON l.ID_lop = h.ID_lop WHERE h.ID_hoi_thao = @ID_hoi_thao;
