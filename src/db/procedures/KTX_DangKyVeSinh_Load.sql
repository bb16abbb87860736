SELECT d.ID_dot_ve_sinh, d.ID_sv, sv.Ma_sv, sv.Ho_ten, d.Hoan_thanh
FROM KTX_DangKyVeSinh d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv
WHERE d.ID_dot_ve_sinh = @ID_dot_ve_sinh
ORDER BY sv.Ma_sv;
