INSERT INTO STU_DanhSachNoHocPhiDuocThi (ID_sv, Hoc_ky, Nam_hoc, Ly_do, ID_qd) VALUES (@ID_sv, @Hoc_ky, @Nam_hoc, @Ly_do, @ID_qd);
