UPDATE STU_QuyetDinhDuocThi SET So_qd = @So_qd, Ngay_qd = @Ngay_qd, Hoc_ky = @Hoc_ky, Nam_hoc = @Nam_hoc WHERE ID_qd = @ID_qd;
