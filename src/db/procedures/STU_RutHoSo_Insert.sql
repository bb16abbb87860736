INSERT OR REPLACE INTO STU_RutHoSo (ID_sv, Nam_hoc, Ngay_rut, Ly_do) VALUES (@ID_sv, @Nam_hoc, @Ngay_rut, @Ly_do);
SELECT ID_sv, Nam_hoc, Ngay_rut, Ly_do FROM STU_RutHoSo WHERE ID_sv = @ID_sv;
