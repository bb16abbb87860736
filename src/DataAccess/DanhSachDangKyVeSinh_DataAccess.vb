Imports System.Data.SqlClient
Imports TELVILIOConnect

Namespace Global.TELVILIO.DataAccess
    ''' <summary>
    ''' Loads and updates KTX_DangKyVeSinh_ rows for one ID_dot_ve_sinh, building the parameters
    ''' inline.
    ''' </summary>
    Public Class DanhSachDangKyVeSinh_DataAccess
        Public Function DanhSachDangKyVeSinh_Load(ByVal ID_dot_ve_sinh As Integer) As DataTable
            Return Connect.SelectTableSP("KTX_DangKyVeSinh_Load", {New SqlParameter("@ID_dot_ve_sinh", ID_dot_ve_sinh)})
        End Function

        ''' <summary>
        ''' Identifies the row by the ID_dot_ve_sinh and ID_sv pair and sends only isHoan_thanh as
        ''' the value to set, as a Boolean-typed parameter.
        ''' </summary>
        Public Function DanhSachDangKyVeSinh_Update(ByVal ID_dot_ve_sinh As Integer, ByVal ID_sv As String, ByVal isHoan_thanh As Boolean) As Integer
            Dim prms() As SqlParameter = {New SqlParameter("@ID_dot_ve_sinh", ID_dot_ve_sinh), New SqlParameter("@ID_sv", ID_sv), New SqlParameter("@isHoan_thanh", isHoan_thanh)}
            Return Connect.ExecuteSP("KTX_DangKyVeSinh_Update", prms)
        End Function
    End Class
End Namespace
