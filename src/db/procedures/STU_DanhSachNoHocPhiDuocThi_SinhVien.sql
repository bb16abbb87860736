SELECT ID_sv, Hoc_ky, Nam_hoc, Ly_do, ID_qd FROM STU_DanhSachNoHocPhiDuocThi
WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc;
