SELECT * FROM STU_HoiDongBaoVe WHERE Dot_bao_ve = @Dot_bao_ve AND Nam_bao_ve = @Nam_bao_ve ORDER BY ID_hd;
