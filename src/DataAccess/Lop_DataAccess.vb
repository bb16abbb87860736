Imports TELVILIO.Objects
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Wraps the STU_Lop and related stored procedures for classes: filtered class lists, lists by
    ''' system and intake year, student info, duplicate-name checks, and the insert, update,
    ''' graduation-flag and delete commands. Four list methods go through DanhSach, which fills any
    ''' filter the caller does not supply with -1 or Nothing. Insert and update share Luu, which
    ''' maps a TELVILIOLop onto the same eleven parameters, so a new TELVILIOLop field has to be
    ''' added there to reach either procedure.
    ''' </summary>
    Public Class Lop_DataAccess
        ''' <summary>
        ''' Shared core of the class lists. The wrappers pass -1 for every numeric filter they do
        ''' not take from the caller. A Nothing dsID_lop is forwarded as is.
        ''' </summary>
        Private Shared Function DanhSach(ByVal dsID_lop As String, ByVal Tinh_chat As Integer, ByVal Lop_chuyen_nganh As Integer, ByVal Lop_hanh_chinh As Integer, ByVal Thac_sy As Integer) As DataTable
            Return Connect.SelectTableSP("STU_Lop_DanhSach", ThamSoCap("@dsID_lop", dsID_lop, "@Tinh_chat", Tinh_chat, "@Lop_chuyen_nganh", Lop_chuyen_nganh, "@Lop_hanh_chinh", Lop_hanh_chinh, "@Thac_sy", Thac_sy))
        End Function

        Public Function HienThi_TELVILIOLop_DanhSachNganh2(ByVal dsID_lop_nganh2 As String) As DataTable
            ' Only the ID list comes from the caller; all four numeric filters are -1.
            Return DanhSach(dsID_lop_nganh2, -1, -1, -1, -1)
        End Function

        Public Function HienThi_TELVILIOLop_DanhSach(ByVal Tinh_chat As Integer, ByVal Lop_chuyen_nganh As Integer, ByVal Lop_hanh_chinh As Integer) As DataTable
            ' The two HienThi_TELVILIOLop_DanhSach overloads differ only in whether a class-ID
            ' list is passed. This one sends Nothing for it.
            Return DanhSach(Nothing, Tinh_chat, Lop_chuyen_nganh, Lop_hanh_chinh, -1)
        End Function

        Public Function HienThi_TELVILIOLop_DanhSach(ByVal dsID_lop As String, ByVal Tinh_chat As Integer, ByVal Lop_chuyen_nganh As Integer, ByVal Lop_hanh_chinh As Integer) As DataTable
            ' @Thac_sy stays -1 in both overloads.
            Return DanhSach(dsID_lop, Tinh_chat, Lop_chuyen_nganh, Lop_hanh_chinh, -1)
        End Function

        Public Function HienThi_TELVILIOLop_DanhSachThacSy(ByVal dsID_lop As String, ByVal ThacSy As Boolean) As DataTable
            ' Converts the Boolean to 1 or 0 for @Thac_sy while the other three filters stay -1.
            ' This is the only wrapper that sends @Thac_sy as anything but -1.
            Return DanhSach(dsID_lop, -1, -1, -1, If(ThacSy, 1, 0))
        End Function

        Public Function HienThi_TELVILIOLop_DanhSach_He_KhoaHoc(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer) As DataTable
            Return Connect.SelectTableSP("STU_Lop_DanhSach_He_KhoaHoc", ThamSoCap("@ID_he", ID_he, "@Khoa_hoc", Khoa_hoc))
        End Function

        Public Function GetInFoSv(ByVal ID_sv As String) As DataTable
            Return Connect.SelectTableSP("STU_HoSoSinhVien_GetInFoSv", ThamSoCap("@ID_sv", ID_sv))
        End Function

        Public Function Danh_sach_lop_dang_ky_tin_chi(ByVal ID_lop_tc As Integer) As DataTable
            Return Connect.SelectTableSP("STU_Lop_DanhSachDangKyTinChi", ThamSoCap("@ID_lop_tc", ID_lop_tc))
        End Function

        ''' <summary>
        ''' ID_lop is taken separately from obj, so the same object can be written as a new row (0)
        ''' or onto an existing class (its ID).
        ''' </summary>
        Private Shared Function Luu(ByVal sp As String, ByVal obj As TELVILIOLop, ByVal ID_lop As Integer) As Integer
            Return Connect.ExecuteSP(sp, ThamSoCap("@ID_lop", ID_lop, "@Ten_lop", obj.Ten_lop, "@ID_he", obj.ID_he, "@ID_khoa", obj.ID_khoa, "@Khoa_hoc", obj.Khoa_hoc,
                "@ID_chuyen_nganh", obj.ID_chuyen_nganh, "@ID_dt", obj.ID_dt, "@Nien_khoa", obj.Nien_khoa, "@Tinh_chat", obj.Tinh_chat,
                "@Lop_chuyen_nganh", obj.Lop_chuyen_nganh, "@Lop_hanh_chinh", obj.Lop_hanh_chinh))
        End Function

        Public Function ThemMoi_TELVILIOLop(ByVal obj As TELVILIOLop) As Integer
            ' Insert sends @ID_lop as 0. It returns ExecuteSP's Integer, whereas the insert
            ' methods of KetQuaRaSoat and LuanAnDangKyYTuong read a result cell.
            Return Luu("STU_Lop_Insert", obj, 0)
        End Function

        Public Function CapNhat_TELVILIOLop(ByVal obj As TELVILIOLop, ByVal ID_lop As Integer) As Integer
            ' The target class comes from the ID_lop argument, not from obj.
            Return Luu("STU_Lop_Update", obj, ID_lop)
        End Function

        Public Function CapNhat_TELVILIOLop_RaTruong(ByVal ID_lop As Integer) As Integer
            ' Graduation and re-admission share STU_Lop_UpdateRaTruong. @Ra_truong is 1 here and 0
            ' in CapNhat_TELVILIOLop_VaoTruong.
            Return Connect.ExecuteSP("STU_Lop_UpdateRaTruong", ThamSoCap("@ID_lop", ID_lop, "@Ra_truong", 1))
        End Function

        Public Function CapNhat_TELVILIOLop_VaoTruong(ByVal ID_lop As Integer) As Integer
            Return Connect.ExecuteSP("STU_Lop_UpdateRaTruong", ThamSoCap("@ID_lop", ID_lop, "@Ra_truong", 0))
        End Function

        Public Function Xoa_TELVILIOLop(ByVal ID_lop As Integer) As Integer
            Return Connect.ExecuteSP("STU_Lop_Delete", ThamSoCap("@ID_lop", ID_lop))
        End Function

        Public Function KiemTra_Exits(ByVal Ten_lop As String, ByVal ID_khoa As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer) As Boolean
            ' Returns True when the procedure returns at least one row for that name within the
            ' given faculty, intake year and major, and False on an empty result.
            Return Connect.SelectTableSP("STU_Lop_KiemTraTonTai", ThamSoCap("@Ten_lop", Ten_lop, "@ID_khoa", ID_khoa, "@Khoa_hoc", Khoa_hoc, "@ID_chuyen_nganh", ID_chuyen_nganh)).Rows.Count > 0
        End Function

        Public Function DanhMucKhoaHoc() As DataTable
            ' This and DanhSachNganh2_TreView call their procedures with no parameters.
            Return Connect.SelectTableSP("STU_Lop_DanhMucKhoaHoc")
        End Function

        Public Function DanhSachNganh2_TreView() As DataTable
            Return Connect.SelectTableSP("STU_ChuyenNganh_TreView")
        End Function
    End Class
End Namespace
