SELECT ct.ID_mon, IFNULL((SELECT MAX(t.TBCMH) FROM MARK_Diem d JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem WHERE d.ID_sv = @ID_sv AND d.ID_mon = ct.ID_mon), -1) AS TBCMH
FROM PLAN_ChuongTrinhDaoTaoChiTiet ct WHERE ct.ID_dt = @ID_dt AND ct.Nhom_tu_chon = @Nhom_tu_chon AND (@Ky_thu = 0 OR ct.Ky_thu <= @Ky_thu)
ORDER BY TBCMH DESC;
