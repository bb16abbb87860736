INSERT OR IGNORE INTO STU_GiayToNamHe (ID_giay_to, Nam_nhap_hoc, ID_he, ID_doi_tuong_ts) VALUES (@ID_giay_to, @Nam_nhap_hoc, @He_ts, @ID_doi_tuong_ts);
