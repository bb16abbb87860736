SELECT ID_lop FROM STU_Lop WHERE Ten_lop = @Ten_lop AND ID_khoa = @ID_khoa AND Khoa_hoc = @Khoa_hoc AND ID_chuyen_nganh = @ID_chuyen_nganh;
