INSERT INTO PLAN_ThongTinChuongTrinhChiTiet (ID_chuong_trinh, Tieu_de, Noi_dung) VALUES (@ID_chuong_trinh, @Tieu_de, @Noi_dung);
