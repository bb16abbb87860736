SELECT * FROM STU_vLop WHERE ID_lop IN (SELECT sv.ID_lop FROM PLAN_DanhSachLopTinChi d JOIN STU_HoSoSinhVien sv ON sv.ID_sv = d.ID_sv WHERE d.ID_lop_tc = @ID_lop_tc) ORDER BY Ten_lop;
