SELECT ds.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, ds.Hoc_ky, ds.Nam_hoc, ds.Ly_do
FROM STU_DanhSachNoHocPhiDuocThi ds
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = ds.ID_sv
LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE ds.ID_qd = @ID_qd
ORDER BY l.Ten_lop, sv.Ma_sv;
