DELETE FROM STU_DiemNgoaiNgu WHERE ID_sv = @ID_sv AND ID_loai_ngoai_ngu = @ID_loai_ngoai_ngu AND Hoc_ky = @Hoc_ky AND Nam_hoc = @Nam_hoc;
