SELECT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, d.ID_lop_bskt, d.Diem_CC, d.Diem_KT, d.Diem_Thi, d.Diem, m.Phan_tram_CC, m.Phan_tram_KT, m.Phan_tram_TP
FROM BSKT_DanhSachLop d JOIN TS_HoSoThiSinh ts ON ts.ID_thi_sinh = d.ID_thi_sinh JOIN BSKT_Lop l ON l.ID_lop_bskt = d.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
WHERE d.ID_lop_bskt = @ID_lop_bskt AND IFNULL(d.Rut_huy, 0) = 0 AND IFNULL(d.Huy_dang_ky, 0) = 0 ORDER BY ts.Ten, ts.Ho_Dem;
