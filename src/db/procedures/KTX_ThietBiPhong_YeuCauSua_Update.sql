INSERT OR REPLACE INTO KTX_ThietBiPhong_YeuCauSua (ID_yeu_cau, ID_phong_ktx, ID_thiet_bi, Ngay_yeu_cau, Noi_dung, Da_sua)
VALUES (NULLIF(@ID_yeu_cau, 0), @ID_phong_ktx, @ID_thiet_bi, @Ngay_yeu_cau, @Noi_dung, @Da_sua);
