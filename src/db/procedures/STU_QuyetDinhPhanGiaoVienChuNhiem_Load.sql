SELECT ID_qd, So_quyet_dinh, Ngay_quyet_dinh, Hoc_ky, Nam_hoc FROM STU_QuyetDinhPhanGiaoVienChuNhiem
WHERE Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc ORDER BY Ngay_quyet_dinh, ID_qd;
