SELECT a.ID_sv, a.Tong_diem,
    (SELECT x.Xep_loai FROM MARK_XepLoaiRenLuyen x WHERE x.Tu_diem <= a.Tong_diem ORDER BY x.Tu_diem DESC LIMIT 1) AS Xep_loai,
    (SELECT x.Diem_thuong FROM MARK_XepLoaiRenLuyen x WHERE x.Tu_diem <= a.Tong_diem ORDER BY x.Tu_diem DESC LIMIT 1) AS Diem_thuong
FROM (SELECT r.ID_sv, ROUND(AVG(r.Tong_diem), 2) AS Tong_diem FROM MARK_DiemRenLuyen r
      WHERE r.ID_sv = @ID_sv AND (@Hoc_ky = 0 OR r.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR r.Nam_hoc = @Nam_hoc) GROUP BY r.ID_sv) a;
