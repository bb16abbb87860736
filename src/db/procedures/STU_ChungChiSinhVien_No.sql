SELECT c.ID_chung_chi, c.Loai_chung_chi FROM PLAN_ChungChiChuongTrinh p JOIN dmLoaiChungChiSinhVien c ON c.ID_chung_chi = p.ID_chung_chi
WHERE p.ID_dt = @ID_dt AND NOT EXISTS (SELECT 1 FROM STU_ChungChiSinhVien s WHERE s.ID_sv = @ID_sv AND s.ID_chung_chi = p.ID_chung_chi) ORDER BY c.ID_chung_chi;
