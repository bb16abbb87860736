INSERT INTO BSKT_DanhSachLop (ID_lop_bskt, ID_thi_sinh, Duyet, Rut_huy, Huy_dang_ky, Nganh2)
SELECT @ID_lop_tc, @ID_sv, @Duyet, 0, 0, @Nganh2 WHERE NOT EXISTS (SELECT 1 FROM BSKT_DanhSachLop WHERE ID_lop_bskt = @ID_lop_tc AND ID_thi_sinh = @ID_sv);
