DELETE FROM KTX_ThietBiPhong WHERE ID_phong_ktx = @ID_phong_ktx;
