DELETE FROM MARK_XetTotNghiep WHERE ID_sv = @ID_sv AND @Nganh2 = 0;
DELETE FROM MARK_XetTotNghiep_Nganh2 WHERE ID_sv = @ID_sv AND @Nganh2 = 1;
