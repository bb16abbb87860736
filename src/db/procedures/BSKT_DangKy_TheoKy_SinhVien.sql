SELECT COUNT(*) FROM BSKT_DangKyMon WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc;
