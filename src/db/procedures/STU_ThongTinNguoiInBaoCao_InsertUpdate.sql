INSERT OR REPLACE INTO STU_ThongTinNguoiInBaoCao (UserName, Ma_chuc_nang, Tieu_de, Tieu_de2, Ngay_in, Chieu_cao_dong,
  Tieu_de_chuc_danh1, Tieu_de_chuc_danh2, Tieu_de_chuc_danh3, Tieu_de_chuc_danh4, Tieu_de_nguoi_ki1, Tieu_de_nguoi_ki2, Tieu_de_nguoi_ki3, Tieu_de_nguoi_ki4, isNgay_in_de_trong)
VALUES (@UserName, @Ma_chuc_nang, @Tieu_de, @Tieu_de2, @Ngay_in, @Chieu_cao_dong,
  @Tieu_de_chuc_danh1, @Tieu_de_chuc_danh2, @Tieu_de_chuc_danh3, @Tieu_de_chuc_danh4, @Tieu_de_nguoi_ki1, @Tieu_de_nguoi_ki2, @Tieu_de_nguoi_ki3, @Tieu_de_nguoi_ki4, @isNgay_in_de_trong);
