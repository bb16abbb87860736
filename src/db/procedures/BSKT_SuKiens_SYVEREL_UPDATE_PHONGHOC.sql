UPDATE BSKT_SuKien SET ID_phong = @ID_phong WHERE ID = @ID;
