SELECT pv.*, h.Ten_he, k.Ten_khoa FROM BSKT_PhamViDangKy pv JOIN BSKT_Mon m ON m.ID_mon_bskt = pv.ID_mon_bskt
LEFT JOIN dmHe h ON h.ID_he = pv.ID_he LEFT JOIN dmKhoa k ON k.ID_khoa = pv.ID_khoa
WHERE (@ID_dot_tuyen = 0 OR m.ID_dot_tuyen = @ID_dot_tuyen) AND (@ID_mon_bskt = 0 OR pv.ID_mon_bskt = @ID_mon_bskt)
  AND (@ID_he = 0 OR pv.ID_he = @ID_he) AND (@ID_khoa = 0 OR pv.ID_khoa = @ID_khoa);
