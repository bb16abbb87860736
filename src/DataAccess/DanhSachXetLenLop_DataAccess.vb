Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Thin wrapper over two XetLenLop stored procedures. Each method builds its SqlParameter array
    ''' inline and hands it to Connect.SelectTableSP. It returns whatever table the procedure
    ''' yields, including an empty one.
    ''' </summary>
    Public Class DanhSachXetLenLop_DataAccess
        Public Function DanhSach_DaXetThoiHoc(ByVal ID_he As Integer, ByVal Khoa_hoc As Integer, ByVal ID_chuyen_nganh As Integer) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_ThoiHoc", {New SqlParameter("@ID_he", ID_he), New SqlParameter("@Khoa_hoc", Khoa_hoc), New SqlParameter("@ID_chuyen_nganh", ID_chuyen_nganh)})
        End Function

        ''' <summary>
        ''' Both filters are strings here, so Nam_hoc goes to the procedure as text, exactly as the
        ''' caller formats it.
        ''' </summary>
        Public Function DanhSach_CacLanCanhBao_SinhVien(ByVal ID_sv As String, ByVal Nam_hoc As String) As DataTable
            Return Connect.SelectTableSP("MARK_XetLenLop_CanhBao_SinhVien", {New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@Nam_hoc", Nam_hoc)})
        End Function
    End Class
End Namespace
