INSERT INTO MARK_XetTotNghiep_Nganh2 (ID_sv, ID_he, Nam_hoc, Lan_xet, So_bang, TBCHT, TBCHT10, PhanTram_ThiLai, ID_xep_loai, Xep_hang, So_hieu, So_vao_so, So_QD, Ngay_QD, No_GDTC, No_GDQP, No_TH, No_NN,
    Tin_chi_bat_buoc, Tin_chi_tu_chon_thieu, Tin_chi_da_tich_luy, Thong_tin_tin_chi_hoc_phan, Ky_thieu_tin_chi_tu_chon, Ly_do, Ly_do_chi_tiet, Dat_tot_nghiep)
VALUES (@ID_sv, (SELECT l.ID_he FROM STU_HoSoSinhVien sv JOIN STU_Lop l ON l.ID_lop = sv.ID_lop WHERE sv.ID_sv = @ID_sv), @Nam_hoc, @Lan_thu, @So_bang, @TBCHT, @TBCHT10, @PhanTram_ThiLai, @ID_xep_loai, @Xep_hang,
    @So_hieu, @So_vao_so, @So_QD, @Ngay_QD, @No_GDTC, @No_GDQP, @No_TH, @No_NN, @Tin_chi_bat_buoc, @Tin_chi_tu_chon_thieu, @Tin_chi_da_tich_luy,
    @Thong_tin_tin_chi_hoc_phan, @Ky_thieu_tin_chi_tu_chon, @Ly_do, @Ly_do_chi_tiet, @Dat_tot_nghiep);
