UPDATE E_DangkyDayBu SET Status = @Status, Nguoi_duyet = @Nguoi_duyet, Ly_do_khong_duyet = @Ly_do_khong_duyet, Ngay_duyet = datetime('now') WHERE ID = @ID;
