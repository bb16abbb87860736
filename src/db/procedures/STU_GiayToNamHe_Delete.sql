DELETE FROM STU_GiayToNamHe WHERE ID_giay_to = @ID_giay_to AND Nam_nhap_hoc = @Nam_nhap_hoc AND ID_he = @He_ts AND ID_doi_tuong_ts = @ID_doi_tuong_ts;
