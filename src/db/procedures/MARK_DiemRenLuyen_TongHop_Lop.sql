SELECT a.ID_sv, a.Tong_diem, x.ID_xep_loai, x.Xep_loai, x.Diem_thuong
FROM (SELECT r.ID_sv, ROUND(AVG(r.Tong_diem), 2) AS Tong_diem FROM MARK_DiemRenLuyen r JOIN STU_HoSoSinhVien sv ON sv.ID_sv = r.ID_sv
      WHERE ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' AND (@Hoc_ky = 0 OR r.Hoc_ky = @Hoc_ky) AND (@Nam_hoc = '' OR r.Nam_hoc = @Nam_hoc)
      GROUP BY r.ID_sv) a
LEFT JOIN MARK_XepLoaiRenLuyen x ON x.Tu_diem = (SELECT MAX(y.Tu_diem) FROM MARK_XepLoaiRenLuyen y WHERE y.Tu_diem <= a.Tong_diem)
ORDER BY a.ID_sv;
