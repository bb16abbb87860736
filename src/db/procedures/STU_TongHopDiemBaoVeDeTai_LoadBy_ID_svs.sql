SELECT th.*, sv.Ma_sv, sv.Ho_ten FROM STU_TongHopDiemBaoVeDeTai th JOIN STU_HoSoSinhVien sv ON sv.ID_sv = th.ID_sv
WHERE ',' || REPLACE(@ID_svs, ' ', '') || ',' LIKE '%,' || th.ID_sv || ',%'
ORDER BY sv.Ma_sv, th.Loai;
