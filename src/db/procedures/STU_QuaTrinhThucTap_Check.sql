SELECT COUNT(*) AS So_ban_ghi FROM STU_QuaTrinhThucTap
WHERE ID_sv = @ID_sv AND Noi_thuc_tap = @Noi_thuc_tap AND Tu_ngay = @Tu_ngay AND ID_thuc_tap <> @ID_thuc_tap;
