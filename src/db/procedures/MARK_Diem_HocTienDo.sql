SELECT COUNT(*) = 0 FROM PLAN_ChuongTrinhDaoTaoChiTiet ct
WHERE ct.ID_dt = @ID_dt AND ct.Ky_thu <= @Ky_thu AND IFNULL(ct.Tu_chon, 0) = 0
  AND NOT EXISTS (SELECT 1 FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv AND d.ID_mon = ct.ID_mon AND t.TBCMH >= 4
      AND (t.Nam_hoc_thi < @Nam_hoc OR (t.Nam_hoc_thi = @Nam_hoc AND t.Hoc_ky_thi <= @Hoc_ky)) AND (@Ky_dang_ky = 0 OR IFNULL(t.Ky_phu_thi, 0) = @Ky_dang_ky));
