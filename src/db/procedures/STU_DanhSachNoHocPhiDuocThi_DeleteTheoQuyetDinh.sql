DELETE FROM STU_DanhSachNoHocPhiDuocThi WHERE ID_qd = @ID_qd;
SELECT changes() AS So_ban_ghi;
