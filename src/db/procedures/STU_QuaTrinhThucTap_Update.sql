UPDATE STU_QuaTrinhThucTap SET ID_sv = @ID_sv, Noi_thuc_tap = @Noi_thuc_tap, Tu_ngay = @Tu_ngay, Den_ngay = @Den_ngay, Ghi_chu = @Ghi_chu
WHERE ID_thuc_tap = @ID_thuc_tap;
