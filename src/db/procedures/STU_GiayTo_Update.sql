UPDATE STU_GiayTo SET Ma_giay_to = @Ma_giay_to, Ten_giay_to = @Ten_giay_to, Phai_nop = @Phai_nop WHERE ID_giay_to = @ID_giay_to;
