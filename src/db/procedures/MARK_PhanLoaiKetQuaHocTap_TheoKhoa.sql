SELECT l.ID_khoa, COUNT(DISTINCT k.ID_sv) AS So_sv_khoa FROM MARK_TongHopDiemKy k JOIN STU_HoSoSinhVien s ON s.ID_sv = k.ID_sv JOIN STU_Lop l ON l.ID_lop = s.ID_lop
WHERE l.ID_he = @ID_he AND k.Hoc_ky = @Hoc_ky AND k.Nam_hoc = @Nam_hoc AND IFNULL(k.Ky_dang_ky, 0) = 0 GROUP BY l.ID_khoa ORDER BY l.ID_khoa;
