SELECT COUNT(*) FROM BSKT_DangKyMon WHERE ID_sv = @ID_sv AND ID_mon = @ID_mon AND Hoc_ky = @Hoc_ky_thi AND Nam_hoc = @Nam_hoc_thi AND (@Ky_dang_ky = 0 OR IFNULL(Ky_dang_ky, 0) = @Ky_dang_ky);
