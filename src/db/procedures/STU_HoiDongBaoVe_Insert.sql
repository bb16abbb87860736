INSERT INTO STU_HoiDongBaoVe (Ten_hoi_dong, Dot_bao_ve, Nam_bao_ve) VALUES (@Ten_hoi_dong, @Dot_bao_ve, @Nam_bao_ve);
SELECT last_insert_rowid() AS ID_hd;
