SELECT ID, Nam, Khoa_hoc, So_sinh_vien, So_dat, Ghi_chu FROM STU_ThongKeSinhVienIelts WHERE Nam = @Nam ORDER BY Khoa_hoc;
