SELECT k.ID_sv, k.Hoc_ky, k.Nam_hoc, k.Ky_dang_ky, k.ID_xep_loai, x.Xep_loai, CASE WHEN @Lan_thi = 1 THEN k.TBCHT_KY1 ELSE k.TBCHT_KY_Max END AS TBCHT, k.TBCHT_KY1, k.TBCHT_KY_Max, k.So_hoc_trinh_tl
FROM MARK_TongHopDiemKy k LEFT JOIN MARK_XepLoaiHocTap x ON x.ID_xep_loai = k.ID_xep_loai
WHERE k.ID_sv = @ID_sv AND k.Hoc_ky = @Hoc_ky AND k.Nam_hoc = @Nam_hoc AND IFNULL(k.Ky_dang_ky, 0) = @Ky_dang_ky;
