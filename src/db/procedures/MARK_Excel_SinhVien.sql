SELECT sv.ID_sv, sv.Ho_ten, l.Ten_lop, (SELECT ct.ID_dt FROM PLAN_ChuongTrinhDaoTaoChiTiet ct WHERE ct.ID_dt = l.ID_dt AND ct.ID_mon = @ID_mon) AS ID_dt
FROM STU_HoSoSinhVien sv LEFT JOIN STU_Lop l ON l.ID_lop = sv.ID_lop WHERE sv.Ma_sv = @Ma_sv;
