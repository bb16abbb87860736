SELECT ID_giay_to, Ma_giay_to, Ten_giay_to, Phai_nop FROM STU_GiayTo ORDER BY Ma_giay_to;
