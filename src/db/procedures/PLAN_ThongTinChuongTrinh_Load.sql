SELECT ID_chuong_trinh, Ten_chuong_trinh, Doi_tac, Nam_bat_dau FROM PLAN_ThongTinChuongTrinh WHERE ID_chuong_trinh = @ID_chuong_trinh;
