SELECT sv.ID_sv, sv.Ma_sv, sv.Ho_ten, l.Ten_lop, nn.Diem_ielts, nn.Ngay_cap_chung_chi
FROM STU_SinhVienNgoaiNgu nn
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = nn.ID_sv
LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop
WHERE IFNULL(nn.Diem_ielts, '') <> ''
ORDER BY l.Ten_lop, sv.Ma_sv;
