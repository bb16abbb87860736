SELECT * FROM STU_ThongTinNguoiInBaoCao WHERE UserName = @UserName ORDER BY Ma_chuc_nang;
