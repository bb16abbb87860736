UPDATE MARK_XetTotNghiep SET So_QD = IFNULL(@So_QD, So_QD), Ngay_QD = IFNULL(@Ngay_QD, Ngay_QD), So_hieu = IFNULL(@So_hieu, So_hieu),
    So_vao_so = IFNULL(@So_vao_so, So_vao_so), Lock = IFNULL(@Lock, Lock) WHERE ID_sv = @ID_sv AND @Nganh2 = 0;
UPDATE MARK_XetTotNghiep_Nganh2 SET So_QD = IFNULL(@So_QD, So_QD), Ngay_QD = IFNULL(@Ngay_QD, Ngay_QD), So_hieu = IFNULL(@So_hieu, So_hieu),
    So_vao_so = IFNULL(@So_vao_so, So_vao_so), Lock = IFNULL(@Lock, Lock) WHERE ID_sv = @ID_sv AND @Nganh2 = 1;
