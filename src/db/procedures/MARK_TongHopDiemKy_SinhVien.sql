SELECT k.*, x.Xep_loai FROM MARK_TongHopDiemKy k LEFT JOIN MARK_XepLoaiHocTap x ON x.ID_xep_loai = k.ID_xep_loai AND x.Thang_diem = 10
WHERE k.ID_sv = @ID_sv ORDER BY k.Nam_hoc, k.Hoc_ky;
