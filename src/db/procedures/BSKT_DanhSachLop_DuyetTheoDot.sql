UPDATE BSKT_DanhSachLop SET Duyet = @Duyet
WHERE (@ID_sv = 0 OR ID_thi_sinh = @ID_sv)
  AND ID_lop_bskt IN (SELECT l.ID_lop_bskt FROM BSKT_Lop l JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt JOIN TS_DotTuyenSinh d ON d.ID_dot_tuyen = m.ID_dot_tuyen
                      WHERE m.ID_dot_tuyen = @Ky_dang_ky AND (@ID_he = 0 OR d.ID_he = @ID_he));
