-- A numbering call (So_bang given) changes only round, year, average, rank and number; a review call keeps the number.
UPDATE MARK_XetTotNghiep_Nganh2 SET Lan_xet = @Lan_thu, Nam_hoc = @Nam_hoc, TBCHT = @TBCHT, ID_xep_loai = @ID_xep_loai, So_bang = IFNULL(NULLIF(@So_bang, ''), So_bang) WHERE ID_sv = @ID_sv;
UPDATE MARK_XetTotNghiep_Nganh2 SET TBCHT10 = @TBCHT10, PhanTram_ThiLai = @PhanTram_ThiLai, Xep_hang = @Xep_hang, No_GDTC = @No_GDTC, No_GDQP = @No_GDQP, No_TH = @No_TH, No_NN = @No_NN,
    Tin_chi_bat_buoc = @Tin_chi_bat_buoc, Tin_chi_tu_chon_thieu = @Tin_chi_tu_chon_thieu, Tin_chi_da_tich_luy = @Tin_chi_da_tich_luy, Thong_tin_tin_chi_hoc_phan = @Thong_tin_tin_chi_hoc_phan,
    Ky_thieu_tin_chi_tu_chon = @Ky_thieu_tin_chi_tu_chon, Ly_do = @Ly_do, Ly_do_chi_tiet = @Ly_do_chi_tiet, Dat_tot_nghiep = @Dat_tot_nghiep
WHERE ID_sv = @ID_sv AND @So_bang = '';
SELECT COUNT(*) FROM MARK_XetTotNghiep_Nganh2 WHERE ID_sv = @ID_sv;
