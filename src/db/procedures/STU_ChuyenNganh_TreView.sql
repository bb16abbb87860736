SELECT n.ID_nganh, n.Ten_nganh, cn.ID_chuyen_nganh, cn.Chuyen_nganh FROM dmNganh n LEFT JOIN dmChuyenNganh cn ON cn.ID_nganh = n.ID_nganh ORDER BY n.Ten_nganh, cn.Chuyen_nganh;
