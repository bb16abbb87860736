SELECT rowid AS Thu_tu, ID_chuong_trinh, Tieu_de, Noi_dung FROM PLAN_ThongTinChuongTrinhChiTiet WHERE ID_chuong_trinh = @ID_chuong_trinh ORDER BY rowid;
