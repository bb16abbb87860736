UPDATE BSKT_DanhSachLop SET Duyet = IFNULL(@Duyet, Duyet), Rut_huy = IFNULL(@Rut_huy, Rut_huy), Huy_dang_ky = IFNULL(@Huy_dang_ky, Huy_dang_ky),
    Diem_CC = CASE WHEN @Xoa_diem = 1 THEN NULL ELSE Diem_CC END, Diem_KT = CASE WHEN @Xoa_diem = 1 THEN NULL ELSE Diem_KT END,
    Diem_Thi = CASE WHEN @Xoa_diem = 1 THEN NULL ELSE Diem_Thi END, Diem = CASE WHEN @Xoa_diem = 1 THEN NULL ELSE Diem END
WHERE ID_thi_sinh = @ID_sv AND ID_lop_bskt = @ID_lop_tc;
