UPDATE MARK_XetLenLop SET Lan_canh_bao_hd = @Lan_canh_bao_hd WHERE ID_sv = @ID_sv AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc;
