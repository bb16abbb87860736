SELECT l.*, m.ID_dot_tuyen, m.ID_mon, mh.Ky_hieu, mh.Ten_mon, m.So_tin_chi, (SELECT COUNT(*) FROM BSKT_DanhSachLop d WHERE d.ID_lop_bskt = l.ID_lop_bskt) AS Si_so
FROM BSKT_Lop l JOIN BSKT_Mon m ON m.ID_mon_bskt = l.ID_mon_bskt LEFT JOIN dmMonHoc mh ON mh.ID_mon = m.ID_mon
WHERE l.ID_lop_bskt = @ID_lop_bskt;
