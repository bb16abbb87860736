DELETE FROM PLAN_ThongTinChuongTrinh WHERE ID_chuong_trinh = @ID_chuong_trinh;
