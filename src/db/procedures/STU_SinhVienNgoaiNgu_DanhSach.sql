SELECT sv.ID_sv, sv.Ho_ten, sv.Ma_sv, nn.Ma_sv_doi_tac, sv.Ngay_sinh, sv.Gioi_tinh, nn.Lop12, nn.Diem3, nn.Diem_ielts, nn.Cap_do_tieng_anh,
  nn.Cap_do_tieng_anh_hien_tai, nn.Ky_nhap_hoc, nn.Ky_nop_chung_chi, nn.Ngay_cap_chung_chi, nn.Ngay_nop_chung_chi, nn.Ghichu_Diem_Ielts, nn.Trang_thai,
  nn.Noi_cap_chung_chi, nn.Don_vi_cap_chung_chi
FROM STU_HoSoSinhVien sv
LEFT JOIN STU_SinhVienNgoaiNgu nn ON nn.ID_sv = sv.ID_sv
WHERE ',' || REPLACE(@ID_lops, ' ', '') || ',' LIKE '%,' || sv.ID_lop || ',%'
ORDER BY sv.Ma_sv;
