SELECT * FROM STU_vLop
WHERE (@dsID_lop IS NULL OR ',' || REPLACE(@dsID_lop, ' ', '') || ',' LIKE '%,' || ID_lop || ',%')
  AND (@Tinh_chat = -1 OR Tinh_chat = @Tinh_chat) AND (@Lop_chuyen_nganh = -1 OR Lop_chuyen_nganh = @Lop_chuyen_nganh)
  AND (@Lop_hanh_chinh = -1 OR Lop_hanh_chinh = @Lop_hanh_chinh) AND (@Thac_sy = -1 OR Thac_sy = @Thac_sy)
ORDER BY Ten_lop;
