UPDATE MARK_Diem SET Diem_thi = @Diem_thi, Diem_so = @Diem_so, Diem_chu = @Diem_chu, Hoc_ky = @Hoc_ky, Nam_hoc = @Nam_hoc WHERE ID_diem = @ID_diem;
