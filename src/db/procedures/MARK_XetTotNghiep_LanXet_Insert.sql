INSERT INTO MARK_XetTotNghiep_LanXet (Nam_xet_tot_nghiep, Lan_xet, ID_he, Ngay_xet) VALUES (@Nam_xet_tot_nghiep, @Lan_xet, @ID_he, @Ngay_xet);
SELECT last_insert_rowid();
