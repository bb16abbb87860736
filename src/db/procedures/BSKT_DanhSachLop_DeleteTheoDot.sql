DELETE FROM BSKT_DanhSachLop
WHERE ID_thi_sinh = @ID_sv AND (@Nganh2 = -1 OR IFNULL(Nganh2, 0) = @Nganh2)
  AND ID_lop_bskt IN (SELECT l.ID_lop_bskt FROM BSKT_Lop l JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
                      WHERE ',' || REPLACE(@dsKy_dang_ky, ' ', '') || ',' LIKE '%,' || m.ID_dot_tuyen || ',%');
