DELETE FROM STU_RutHoSo WHERE ID_sv = @ID_sv;
SELECT changes() AS So_ban_ghi;
