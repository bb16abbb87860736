SELECT ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, ts.Ngay_sinh FROM TS_HoSoThiSinh ts
WHERE ts.TS_DotTuyenSinh_ID = @ID_dot_tuyen
  AND NOT EXISTS (SELECT 1 FROM BSKT_DanhSachLop d JOIN BSKT_Lop l ON l.ID_lop_bskt = d.ID_lop_bskt JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt
                  WHERE d.ID_thi_sinh = ts.ID_thi_sinh AND m.ID_mon = @ID_mon AND m.ID_dot_tuyen = @ID_dot_tuyen)
ORDER BY ts.Ten, ts.Ho_Dem;
