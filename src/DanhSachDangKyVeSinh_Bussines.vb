''' <summary>
''' Loads the list for an ID_dot_ve_sinh and updates one ID_sv entry within it. Each call delegates
''' to a new DanhSachDangKyVeSinh_DataAccess and returns its result or rethrows its exception.
''' </summary>
Public Class DanhSachDangKyVeSinh_Bussines
    Public Function DanhSachDangKyVeSinh_Load(ID_dot_ve_sinh As Integer) As DataTable
        Try
            Dim da As New TELVILIO.DataAccess.DanhSachDangKyVeSinh_DataAccess
            Return da.DanhSachDangKyVeSinh_Load(ID_dot_ve_sinh)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The ID_dot_ve_sinh and ID_sv pair picks the entry, and isHoan_thanh is forwarded as given,
    ''' so False is passed on rather than skipped.
    ''' </summary>
    Public Function DanhSachDangKyVeSinh_Update(ID_dot_ve_sinh As Integer, ID_sv As String, isHoan_thanh As Boolean) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.DanhSachDangKyVeSinh_DataAccess
            Return da.DanhSachDangKyVeSinh_Update(ID_dot_ve_sinh, ID_sv, isHoan_thanh)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
