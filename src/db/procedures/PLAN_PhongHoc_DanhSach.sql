SELECT ID_phong, So_phong, Suc_chua, ID_loai_phong FROM PLAN_PhongHoc ORDER BY So_phong;
