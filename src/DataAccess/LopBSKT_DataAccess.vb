Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>BSKT classes of an intake (ID_lop_tc is the BSKT class), their registrations and sessions.</summary>
    Public Class LopBSKT_DataAccess
        Private Shared Function DanhSach_TKB(ByVal ID_dot_tuyen As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer, Optional ByVal Tu_nam As Integer = 0, Optional ByVal Den_nam As Integer = 0) As DataTable
            Return Connect.SelectTableSP("BSKT_Lop_DanhSach_TKB", ThamSoCap("@ID_dot_tuyen", ID_dot_tuyen, "@Tu_tuan", Tu_tuan, "@Den_tuan", Den_tuan, "@Ca_huy", 0, "@Tu_nam", Tu_nam, "@Den_nam", Den_nam))
        End Function

        Public Function HienThi_TELVILIOLopBSKT_DanhSach_TKB(ByVal ID_dot_tuyen As Integer) As DataTable
            ' Week bounds 0 to 0 and year bounds left at their default 0.
            ' HienThi_TELVILIOLopBSKT_DanhSach_TKB_DanhSach makes the identical call, so both
            ' return the same table.
            Return DanhSach_TKB(ID_dot_tuyen, 0, 0)
        End Function

        Public Function HienThi_TELVILIOLopBSKT_DanhSach_TKB_DanhSach(ByVal ID_dot_tuyen As Integer) As DataTable
            Return DanhSach_TKB(ID_dot_tuyen, 0, 0)
        End Function

        Public Function HienThi_TELVILIOLopBSKT_DanhSach_TKB_TuanThu(ByVal ID_dot_tuyen As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer) As DataTable
            ' Passes the caller's week bounds through and leaves the year bounds at 0.
            Return DanhSach_TKB(ID_dot_tuyen, Tu_tuan, Den_tuan)
        End Function

        Public Function HienThi_TELVILIOLopTinChi_DanhSach_TKB_TuanThu(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer) As DataTable
            ' The registration term is sent as @ID_dot_tuyen, and the bounds are handed over in
            ' the helper's order, weeks before years. For example, (5, 2, 3, 1, 4) for
            ' (Ky_dang_ky, Tu_nam, Den_nam, Tu_tuan, Den_tuan) becomes DanhSach_TKB(5, 1, 4, 2,
            ' 3).
            Return DanhSach_TKB(Ky_dang_ky, Tu_tuan, Den_tuan, Tu_nam, Den_nam)
        End Function

        Public Function HienThi_TELVILIOLopSinhVienDangKyTinChi_DanhSach(ByVal Huy_lop As Integer, ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lops As String) As DataTable
            ' The procedure receives three values: the cancel flag, the major and the ID_lops
            ' string as given.
            Return Connect.SelectTableSP("BSKT_DanhSachLop_DangKy", ThamSoCap("@Huy_lop", Huy_lop, "@ID_chuyen_nganh", ID_chuyen_nganh, "@ID_lops", ID_lops))
        End Function

        Public Function HienThi_TELVILIOThongKeSVLopTinChi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lops As String) As DataTable
            ' This method and the next send the same two parameters, @ID_chuyen_nganh and
            ' @ID_lops, to two different statistics procedures.
            Return Connect.SelectTableSP("BSKT_DanhSachLop_ThongKeLop", ThamSoCap("@ID_chuyen_nganh", ID_chuyen_nganh, "@ID_lops", ID_lops))
        End Function

        Public Function HienThi_TELVILIOThongKeSinhVienDangKyTinChi_DanhSach(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_he As Integer, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer, ByVal ID_lops As String) As DataTable
            Return Connect.SelectTableSP("BSKT_DanhSachLop_ThongKeThiSinh", ThamSoCap("@ID_chuyen_nganh", ID_chuyen_nganh, "@ID_lops", ID_lops))
        End Function

        Public Function CapNhat_TELVILIOHuyLopTinChi(ByVal ID_lop_tc As Integer, ByVal Huy_lop As Integer, ByVal Ly_do As String) As Integer
            ' The caller's ID_lop_tc is sent under @ID_lop_bskt, the BSKT class key. The flag and
            ' reason pass through unchanged.
            Return Connect.ExecuteSP("BSKT_Lop_HuyLop", ThamSoCap("@ID_lop_bskt", ID_lop_tc, "@Huy_lop", Huy_lop, "@Ly_do", Ly_do))
        End Function

        Public Function CapNhat_TELVILIOHuyDangKySV(ByVal ID_lop_tc As Integer, ByVal ID_sv As Integer, ByVal Ly_do As String) As Integer
            ' Both keys are renamed: ID_lop_tc goes in as @ID_lop_bskt and ID_sv as @ID_thi_sinh.
            Return Connect.ExecuteSP("BSKT_DanhSachLop_HuyDangKy", ThamSoCap("@ID_lop_bskt", ID_lop_tc, "@ID_thi_sinh", ID_sv, "@Ly_do", Ly_do))
        End Function

        Public Function SuKiensLopTinChi(ByVal ID_lop_tc As Integer) As DataTable
            ' Same procedure and parameter as MonBSKT_DataAccess.Check_SuKien_LopTinChi.
            Return Connect.SelectTableSP("BSKT_SuKien_LopBSKT", ThamSoCap("@ID_lop_bskt", ID_lop_tc))
        End Function

        Public Function SuKiensTrungLichThiSinh(ByVal Tu_ngay As Date, ByVal Den_ngay As Date, ByVal ID_lop_tc_tu As Integer, ByVal So_tiet As Integer, ByVal thu As Integer, ByVal tiet As Integer, ByVal ID_sv As Integer) As DataTable
            ' ID_lop_tc_tu is sent as @ID_lop_bskt and ID_sv as @ID_thi_sinh. The clash test
            ' itself is done by BSKT_SuKien_TrungLichThiSinh on the date range and the @So_tiet,
            ' @Thu and @Tiet values.
            Return Connect.SelectTableSP("BSKT_SuKien_TrungLichThiSinh", ThamSoCap("@Tu_ngay", Tu_ngay, "@Den_ngay", Den_ngay, "@ID_lop_bskt", ID_lop_tc_tu, "@So_tiet", So_tiet, "@Thu", thu, "@Tiet", tiet, "@ID_thi_sinh", ID_sv))
        End Function

        Public Function tkb_PhongHoc(ByVal Ky_dang_ky As Integer) As DataTable
            ' tkb_PhongHoc and tkb_GiangVien call the same procedure and differ only in
            ' @Theo_phong, which is 1 here and 0 in tkb_GiangVien.
            Return Connect.SelectTableSP("BSKT_SuKien_TKB", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@Theo_phong", 1))
        End Function

        Public Function tkb_GiangVien(ByVal Ky_dang_ky As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_SuKien_TKB", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@Theo_phong", 0))
        End Function

        Public Function HienThi_DanhSach_ChuaHoc(ByVal ID_dot_tuyen As Integer, ByVal ID_mon As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_DanhSachLop_ChuaHoc", ThamSoCap("@ID_dot_tuyen", ID_dot_tuyen, "@ID_mon", ID_mon))
        End Function

        Private Shared Function Copy(ByVal ID_lop_bskt_copy As Integer, ByVal ID_lop_bskt_paste As Integer, ByVal Doi_buoi As Integer, ByVal Doi_cap_tiet As Integer) As Integer
            ' Doi_buoi and Doi_cap_tiet are 0/1 flags. The three public wrappers set at most one
            ' of them, so none of them sends both as 1.
            Return Connect.ExecuteSP("BSKT_SuKien_Copy", ThamSoCap("@ID_lop_bskt_copy", ID_lop_bskt_copy, "@ID_lop_bskt_paste", ID_lop_bskt_paste, "@Doi_buoi", Doi_buoi, "@Doi_cap_tiet", Doi_cap_tiet))
        End Function

        Public Function CopySuKien(ByVal ID_lop_bskt_copy As Integer, ByVal ID_lop_bskt_paste As Integer) As Integer
            ' Plain copy: both flags are 0.
            Return Copy(ID_lop_bskt_copy, ID_lop_bskt_paste, 0, 0)
        End Function

        Public Function CopySuKien_DoiBuoi(ByVal ID_lop_bskt_copy As Integer, ByVal ID_lop_bskt_paste As Integer) As Integer
            ' Sets only the Doi_buoi flag.
            Return Copy(ID_lop_bskt_copy, ID_lop_bskt_paste, 1, 0)
        End Function

        Public Function CopySuKien_DoiCapTiet(ByVal ID_lop_bskt_copy As Integer, ByVal ID_lop_bskt_paste As Integer) As Integer
            ' Sets only the Doi_cap_tiet flag.
            Return Copy(ID_lop_bskt_copy, ID_lop_bskt_paste, 0, 1)
        End Function
    End Class
End Namespace
