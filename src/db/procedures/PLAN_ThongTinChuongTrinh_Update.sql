UPDATE PLAN_ThongTinChuongTrinh SET Ten_chuong_trinh = @Ten_chuong_trinh, Doi_tac = @Doi_tac, Nam_bat_dau = @Nam_bat_dau WHERE ID_chuong_trinh = @ID_chuong_trinh;
