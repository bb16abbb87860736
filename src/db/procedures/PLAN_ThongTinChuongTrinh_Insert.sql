INSERT INTO PLAN_ThongTinChuongTrinh (Ten_chuong_trinh, Doi_tac, Nam_bat_dau) VALUES (@Ten_chuong_trinh, @Doi_tac, @Nam_bat_dau);
SELECT last_insert_rowid() AS ID_chuong_trinh;
