SELECT cs.ID_ds, cs.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, cs.Noi_cong_tac, cs.Chuc_vu, cs.Dien_thoai, cs.Email
FROM STU_DanhSachCuuSinhVien cs
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = cs.ID_sv
LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
ORDER BY sv.Ma_sv;
