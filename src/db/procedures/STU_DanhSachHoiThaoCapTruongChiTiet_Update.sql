UPDATE STU_DanhSachHoiThaoCapTruongChiTiet SET Ma_cb = @Ma_cb, Ho_ten = @Ho_ten, Vai_tro = @Vai_tro WHERE ID_hoi_thao_chi_tiet = @ID_hoi_thao_chi_tiet;
SELECT * FROM STU_DanhSachHoiThaoCapTruongChiTiet WHERE ID_hoi_thao = (SELECT ID_hoi_thao FROM STU_DanhSachHoiThaoCapTruongChiTiet WHERE ID_hoi_thao_chi_tiet = @ID_hoi_thao_chi_tiet) ORDER BY ID_hoi_thao_chi_tiet;
