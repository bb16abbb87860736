INSERT OR REPLACE INTO STU_DangKyHoc (ID_sv, ID_nganh, Ngay_dang_ky) VALUES (@ID_sv, @ID_nganh, @Ngay_dang_ky);
