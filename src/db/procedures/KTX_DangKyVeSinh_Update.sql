UPDATE KTX_DangKyVeSinh SET Hoan_thanh = @isHoan_thanh WHERE ID_dot_ve_sinh = @ID_dot_ve_sinh AND ID_sv = @ID_sv;
