SELECT mh.ID_mon, mh.Ky_hieu, mh.Ten_mon, pv.ID_lop FROM dmMonHoc mh LEFT JOIN BSKT_PhamViDangKyHocPhan pv ON pv.ID_mon = mh.ID_mon AND (@ID_lop = 0 OR pv.ID_lop = @ID_lop)
WHERE (pv.ID_lop IS NULL) = (@Chon = 1) AND (@ID_dt = 0 OR pv.ID_lop IN (SELECT ID_lop FROM STU_Lop WHERE ID_dt = @ID_dt))
ORDER BY mh.Ten_mon;
