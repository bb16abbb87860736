INSERT INTO STU_ThongKeSinhVienIelts (Nam, Khoa_hoc, So_sinh_vien, So_dat, Ghi_chu) VALUES (@Nam, @Khoa_hoc, @So_sinh_vien, @So_dat, @Ghi_chu);
SELECT last_insert_rowid() AS ID;
