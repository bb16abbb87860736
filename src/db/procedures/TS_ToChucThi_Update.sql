UPDATE TS_ToChucThi SET Ngay_thi = @Ngay_thi, Thoi_gian_lam_bai = @Thoi_gian_lam_bai, ID_hinh_thuc_thi = @ID_hinh_thuc_thi,
       Locked = @Locked, Thoi_gian_thi_mon = @Thoi_gian_thi_mon, Thoi_gian_lam_thu_tuc = @Thoi_gian_lam_thu_tuc
WHERE ID_mon_thi = @ID_mon_thi;
SELECT changes() AS So_ban_ghi;
