SELECT x.ID_sv AS ID_SV, sv.Ma_sv AS Ma_SV, sv.Ho_ten, l.Ten_lop, x.Hoc_ky, x.Nam_hoc, x.Lan_canh_bao, x.Ly_do
FROM MARK_XetLenLop x JOIN STU_HoSoSinhVien sv ON sv.ID_sv = x.ID_sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE x.ID_sv = @ID_sv AND x.Nam_hoc <= @Nam_hoc AND IFNULL(x.Lan_canh_bao, 0) > 0 ORDER BY x.Nam_hoc DESC, x.Hoc_ky DESC;
