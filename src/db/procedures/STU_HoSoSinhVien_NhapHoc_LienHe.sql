SELECT ID_sv, Ma_sv, Ho_ten, Dien_thoai, Email, Facebook
FROM STU_HoSoSinhVien
WHERE Nam_nhap_hoc = @Nam_nhap_hoc
  AND IFNULL(CASE @Lien_he WHEN 'Dien_thoai' THEN Dien_thoai WHEN 'Email' THEN Email ELSE Facebook END, '') <> ''
ORDER BY Ma_sv;
