DELETE FROM STU_GiayTo WHERE ID_giay_to = @ID_giay_to;
