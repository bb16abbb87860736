SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, d.ID_mon, m.Ky_hieu, m.Ten_mon, MAX(t.TBCMH) AS TBCMH, MAX(t.Diem_so) AS Diem_so
FROM STU_HoSoSinhVien sv JOIN MARK_Diem d ON d.ID_sv = sv.ID_sv JOIN MARK_MonHoc m ON m.ID_mon = d.ID_mon
JOIN MARK_DiemThi t ON t.ID_diem = d.ID_diem AND t.Hoc_ky_thi = @Hoc_ky AND t.Nam_hoc_thi = @Nam_hoc
WHERE sv.ID_lop = @ID_lop AND IFNULL(sv.Trang_thai_hoc, '') = 'Đang học'
GROUP BY sv.ID_sv, sv.Ma_sv, sv.Ho_ten, d.ID_mon, m.Ky_hieu, m.Ten_mon ORDER BY sv.ID_sv, d.ID_mon;
