UPDATE STU_DanhSachNoHocPhiDuocThi SET Ly_do = @Ly_do, ID_qd = IFNULL(@ID_qd, ID_qd)
WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc;
