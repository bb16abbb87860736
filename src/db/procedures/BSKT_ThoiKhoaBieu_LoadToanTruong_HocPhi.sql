SELECT v.* FROM BSKT_vThoiKhoaBieu v JOIN PLAN_HocKyDangKy hk ON hk.Ky_dang_ky = v.ID_dot_tuyen WHERE hk.Hoc_ky = @Hoc_ky AND hk.Nam_hoc = @Nam_hoc ORDER BY v.Ten_mon, v.ID_lop_bskt, v.ID;
