UPDATE STU_QuyetDinhPhanGiaoVienChuNhiem SET So_quyet_dinh = @So_quyet_dinh, Ngay_quyet_dinh = @Ngay_quyet_dinh, Hoc_ky = @Hoc_ky, Nam_hoc = @Nam_hoc
WHERE ID_qd = @ID_qd;
