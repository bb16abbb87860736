INSERT INTO MARK_DiemDanh (ID_diem, Hoc_ky, Nam_hoc, Ky_phu, So_tiet_nghi_co_phep, So_tiet_nghi_khong_phep, So_tiet_nghi, Kien_tap, So_lan_vi_pham, Thieu_bai_thuc_hanh, Ghi_chu, Locked)
VALUES (@ID_diem, @Hoc_ky_DD, @Nam_hoc_DD, @Ky_phu_DD, @So_tiet_nghi_co_phep, @So_tiet_nghi_khong_phep, @So_tiet_nghi, @Kien_tap, @So_lan_vi_pham, @Thieu_bai_thuc_hanh, @Ghi_chu, @Locked_dd);
SELECT last_insert_rowid();
