UPDATE BSKT_Mon SET Locked = @Locked WHERE ID_mon_bskt = @ID_mon_bskt;
