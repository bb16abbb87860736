SELECT COUNT(*) FROM MARK_TongHopDiemKy WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc AND IFNULL(Ky_dang_ky, 0) = @Ky_dang_ky;
