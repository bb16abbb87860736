SELECT m.*, mh.Ky_hieu, mh.Ten_mon, mh.ID_bm, (SELECT COUNT(*) FROM BSKT_Lop l WHERE l.ID_mon_bskt = m.ID_mon_bskt) AS So_lop_tc
FROM BSKT_Mon m LEFT JOIN dmMonHoc mh ON mh.ID_mon = m.ID_mon WHERE m.ID_dot_tuyen = @ID_dot_tuyen ORDER BY mh.Ten_mon, m.Ky_hieu_lop;
