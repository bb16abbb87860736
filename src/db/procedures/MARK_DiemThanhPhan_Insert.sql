INSERT INTO MARK_DiemThanhPhan (ID_diem, ID_thanh_phan, Hoc_ky, Nam_hoc, Ky_phu, Lan_thi, Diem, Ly_do, Locked, Locked_kt, Ghi_chu, GhiChuNhapDiemId)
SELECT @ID_diem, @ID_thanh_phan, @Hoc_ky_TP, @Nam_hoc_TP, @Ky_phu, @Lan_thi_TP, @Diem, @Ly_do, @Locked, @Locked_kt, @Ghi_chu, @GhiChuNhapDiemId;
SELECT last_insert_rowid();
