SELECT ID_tham_so, Gia_tri, IFNULL(Active, 0) AS Active, IFNULL(ThongTu_QuyChe, '') AS ThongTu_QuyChe FROM HT_ThamSoHeThong WHERE @ID_nhom = '' OR ID_nhom = @ID_nhom;
