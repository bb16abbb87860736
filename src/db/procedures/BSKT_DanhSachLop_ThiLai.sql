SELECT 0 AS Chon, ts.ID_thi_sinh, ts.Ma_ho_so, ts.Ho_ten, d.Diem_Thi, d.Diem FROM BSKT_DanhSachLop d JOIN TS_HoSoThiSinh ts ON ts.ID_thi_sinh = d.ID_thi_sinh
WHERE d.ID_lop_bskt = @ID_lop_bskt AND d.Diem < 5 ORDER BY ts.Ten;
