SELECT ds.ID_sv, ds.Hoc_ky, ds.Nam_hoc, ds.Ly_do, ds.ID_qd
FROM STU_DanhSachNoHocPhiDuocThi ds
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = ds.ID_sv
WHERE ds.Hoc_ky = @Hoc_ky AND ds.Nam_hoc = @Nam_hoc
  AND ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY sv.Ma_sv;
