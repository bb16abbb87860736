INSERT OR REPLACE INTO STU_DiemNgoaiNgu (ID_sv, ID_loai_ngoai_ngu, Hoc_ky, Nam_hoc, Nghe, Doc, Viet, Noi, Toan_hoc, Tong_diem, Xep_loai, Ghi_chu)
VALUES (@ID_sv, @ID_loai_ngoai_ngu, @Hoc_ky, @Nam_hoc, @Nghe, @Doc, @Viet, @Noi, @Toan_hoc, @Tong_diem, @Xep_loai, @Ghi_chu);
