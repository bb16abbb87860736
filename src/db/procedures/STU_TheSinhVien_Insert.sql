INSERT OR REPLACE INTO STU_TheSinhVien (ID_sv, Ngay_cap_the_sv, Xin_cap_lai_the_sv) VALUES (@ID_sv, @Ngay, 0);
