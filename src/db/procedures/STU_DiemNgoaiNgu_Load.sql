SELECT d.ID_sv, d.ID_loai_ngoai_ngu, d.Nghe, d.Doc, d.Viet, d.Noi, d.Toan_hoc, d.Tong_diem, d.Xep_loai, d.Ghi_chu
FROM STU_DiemNgoaiNgu d
JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%' AND d.Hoc_ky = @Hoc_ky AND d.Nam_hoc = @Nam_hoc;
