UPDATE STU_ThongKeSinhVienIelts SET Nam = @Nam, Khoa_hoc = @Khoa_hoc, So_sinh_vien = @So_sinh_vien, So_dat = @So_dat, Ghi_chu = @Ghi_chu WHERE ID = @ID;
