UPDATE STU_HoSoSinhVien SET Ngay_nhap_hoc = @Ngay_nhap_hoc, Dien_thoai = @Dien_thoai, Email = @Email, Facebook = @Facebook
WHERE ID_sv = @ID_sv;
