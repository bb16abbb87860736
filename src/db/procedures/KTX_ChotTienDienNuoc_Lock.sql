UPDATE KTX_ChotTienDienNuoc SET Khoa = @isLock WHERE Thang = @Thang AND Nam = @Nam;
