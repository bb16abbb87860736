Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>Sessions of BSKT classes, and sittings of year-based (niên chế) exams.</summary>
    Public Class Scheduling_TC_DLL
        ''' <summary>
        ''' This overload serves callers that know only the period. ID_dot_tuyen fills the
        ''' Ky_dang_ky slot, and both year bounds and both week bounds are 0. For example, (7) calls
        ''' the full overload as (7, 0, 0, 0, 0).
        ''' </summary>
        Public Function SuKiensTinChi_Read_from_sukien(ByVal ID_dot_tuyen As Integer) As DataTable
            Return SuKiensTinChi_Read_from_sukien(ID_dot_tuyen, 0, 0, 0, 0)
        End Function

        Public Function SuKiensTinChi_Read_from_sukien(ByVal Ky_dang_ky As Integer, ByVal Tu_nam As Integer, ByVal Den_nam As Integer, ByVal Tu_tuan As Integer, ByVal Den_tuan As Integer) As DataTable
            Return Connect.SelectTableSP("BSKT_SuKien_Read", ThamSoCap("@ID_dot_tuyen", Ky_dang_ky, "@Tu_tuan", Tu_tuan, "@Den_tuan", Den_tuan, "@Tu_nam", Tu_nam, "@Den_nam", Den_nam))
        End Function

        ''' <summary>
        ''' One sitting detail is added. Through ThamSoCap, a Nothing Ghi_chu goes as DBNull; the
        ''' integer ids always carry their value.
        ''' </summary>
        Public Function ToChucThiChiTiet_NienChe_Insert(ByVal ID_thi As Integer, ByVal ID_phong As Integer, ByVal ID_giao_vien As Integer, ByVal Ghi_chu As String) As Integer
            Return Connect.ExecuteSP("MARK_ToChucThiNienCheChiTiet_Insert", ThamSoCap("@ID_thi", ID_thi, "@ID_phong", ID_phong, "@ID_giao_vien", ID_giao_vien, "@Ghi_chu", Ghi_chu))
        End Function

        Public Function ToChucThiChiTiet_NienChe_Load_List(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_ToChucThiNienCheChiTiet_Load_List", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc))
        End Function

        ''' <summary>
        ''' Both clash checks use this shared helper. It always sends all four values; each public
        ''' wrapper puts 0 in the one it does not test. The result is True when any row comes back.
        ''' </summary>
        Private Shared Function Trung(ByVal Cap_tiet As Integer, ByVal Ngay_thi As Date, ByVal ID_phong As Integer, ByVal ID_giao_vien As Integer) As Boolean
            Return Connect.SelectTableSP("MARK_ToChucThiNienChe_CheckExist", ThamSoCap("@Cap_tiet", Cap_tiet, "@Ngay_thi", Ngay_thi, "@ID_phong", ID_phong, "@ID_giao_vien", ID_giao_vien)).Rows.Count > 0
        End Function

        ''' <summary>
        ''' This is the room check, so ID_giao_vien is sent as 0. For example, Cap_tiet 2 with room
        ''' 15 becomes Trung(2, Ngay_thi, 15, 0).
        ''' </summary>
        Public Function ToChucThiNienChe_CheckExist(ByVal Cap_tiet As Integer, ByVal Ngay_thi As Date, ByVal ID_phong As Integer) As Boolean
            Return Trung(Cap_tiet, Ngay_thi, ID_phong, 0)
        End Function

        ''' <summary>
        ''' This is the teacher check, so ID_phong is sent as 0. For example, Cap_tiet 2 with
        ''' teacher 40 becomes Trung(2, Ngay_thi, 0, 40).
        ''' </summary>
        Public Function ToChucThiNienChe_CheckExist_GiaoVien(ByVal Cap_tiet As Integer, ByVal Ngay_thi As Date, ByVal ID_giao_vien As Integer) As Boolean
            Return Trung(Cap_tiet, Ngay_thi, 0, ID_giao_vien)
        End Function

        ''' <summary>
        ''' The six name/value pairs become a six-element array in ThamSoCap. The result is True
        ''' when any row matches.
        ''' </summary>
        Public Function ToChucThiNienChe_CheckExist_MonThi(ByVal Hoc_ky As Integer, ByVal Nam_hoc As String, ByVal ID_mon As Integer, ByVal ID_lop As Integer, ByVal Dot_thi As Integer, ByVal Lan_thi As Integer) As Boolean
            Return Connect.SelectTableSP("MARK_ToChucThiNienChe_CheckExist_MonThi", ThamSoCap("@Hoc_ky", Hoc_ky, "@Nam_hoc", Nam_hoc, "@ID_mon", ID_mon, "@ID_lop", ID_lop, "@Dot_thi", Dot_thi, "@Lan_thi", Lan_thi)).Rows.Count > 0
        End Function
    End Class
End Namespace
