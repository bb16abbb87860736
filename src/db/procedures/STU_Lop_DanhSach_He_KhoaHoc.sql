SELECT * FROM STU_vLop WHERE ID_he = @ID_he AND Khoa_hoc = @Khoa_hoc ORDER BY Ten_lop;
