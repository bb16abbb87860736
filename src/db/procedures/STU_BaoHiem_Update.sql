INSERT OR REPLACE INTO STU_BaoHiem (ID_sv, Nam_hoc, So_the_BHYT, Co_BHYT, Mua_tai_truong, Dac_biet)
VALUES (@ID_sv, @Nam_hoc, @So_the_BHYT, @Co_BHYT, @Mua_tai_truong, @Dac_biet);
