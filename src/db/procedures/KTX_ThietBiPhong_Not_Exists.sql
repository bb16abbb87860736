SELECT ID_thiet_bi, Ten_thiet_bi FROM KTX_ThietBi
WHERE ID_thiet_bi NOT IN (SELECT ID_thiet_bi FROM KTX_ThietBiPhong WHERE ID_phong_ktx = @ID_phong_ktx)
ORDER BY Ten_thiet_bi;
