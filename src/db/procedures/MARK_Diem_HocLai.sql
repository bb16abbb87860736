SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, d.ID_mon, m.Ky_hieu, m.Ten_mon, MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so, COUNT(t.ID_diem_thi) AS So_lan_thi
FROM MARK_Diem d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem
WHERE (@ID_dv = '' OR d.ID_dv = @ID_dv) AND (@ID_dt = '' OR ',' || REPLACE(@ID_dt, ' ', '') || ',' LIKE '%,' || d.ID_dt || ',%') AND (@ID_lop = '' OR ',' || REPLACE(@ID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%') AND (@ID_mon = 0 OR d.ID_mon = @ID_mon)
GROUP BY sv.ID_sv, d.ID_mon HAVING MAX(t.TBCMH) < 4 ORDER BY sv.Ma_sv, m.Ky_hieu;
