INSERT INTO STU_GiayTo (Ma_giay_to, Ten_giay_to, Phai_nop) VALUES (@Ma_giay_to, @Ten_giay_to, @Phai_nop);
SELECT last_insert_rowid() AS ID_giay_to;
