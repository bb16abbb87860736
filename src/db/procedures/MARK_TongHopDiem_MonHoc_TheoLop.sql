UPDATE MARK_Diem SET
    TBCMH = (SELECT t.TBCMH FROM MARK_DiemThi t WHERE t.ID_diem = MARK_Diem.ID_diem ORDER BY t.Diem_so DESC, t.TBCMH DESC LIMIT 1),
    Diem_so = (SELECT t.Diem_so FROM MARK_DiemThi t WHERE t.ID_diem = MARK_Diem.ID_diem ORDER BY t.Diem_so DESC, t.TBCMH DESC LIMIT 1),
    Diem_chu = (SELECT t.Diem_chu FROM MARK_DiemThi t WHERE t.ID_diem = MARK_Diem.ID_diem ORDER BY t.Diem_so DESC, t.TBCMH DESC LIMIT 1)
WHERE ID_dt = @ID_dt AND ID_sv IN (SELECT ID_sv FROM STU_HoSoSinhVien WHERE ID_lop = @ID_lop);
