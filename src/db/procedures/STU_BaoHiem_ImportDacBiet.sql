INSERT OR REPLACE INTO STU_BaoHiem (ID_sv, Nam_hoc, So_the_BHYT, Co_BHYT, Mua_tai_truong, Dac_biet, Ma_sv_doi_tac)
SELECT ID_sv, @Nam_hoc, @So_the_BHYT, 1, 0, @Dac_biet, @Ma_sv_doi_tac FROM STU_HoSoSinhVien WHERE Ma_sv = @Ma_sv;
