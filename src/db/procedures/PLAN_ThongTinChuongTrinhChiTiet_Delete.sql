DELETE FROM PLAN_ThongTinChuongTrinhChiTiet WHERE ID_chuong_trinh = @ID_chuong_trinh;
