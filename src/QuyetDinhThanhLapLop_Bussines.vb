' Forwards loads, inserts, updates and deletes of QuyetDinhThanhLapLop records and their lists to
' QuyetDinhThanhLapLop_DataAccess, with one data-access call per method. Each method creates a
' fresh QuyetDinhThanhLapLop_DataAccess, so nothing is shared between calls. The DataTable or
' Integer from that call is returned unchanged. Exceptions are caught and rethrown, so failures
' surface to the caller.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class QuyetDinhThanhLapLop_Bussines
    ''' <summary>
    ''' Takes no parameters, so any filtering or ordering of the returned table is decided entirely
    ''' in the data-access layer.
    ''' </summary>
    Public Function Load_QuyetDinhThanhLapLop() As DataTable
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.Load_QuyetDinhThanhLapLop()
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Load_QuyetDinhThanhLapLop_DanhSach(ByVal ID_qd As Integer) As DataTable
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.Load_QuyetDinhThanhLapLop_DanhSach(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Forwards both ID_qd and ID_sv, unlike Xoa_QuyetDinhThanhLapLop_DanhSach, which receives only
    ''' ID_qd.
    ''' </summary>
    Public Function Xoa_QuyetDinhThanhLapLopChiTiet(ByVal ID_qd As Integer, ByVal ID_sv As Integer) As Integer
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.Xoa_QuyetDinhThanhLapLopChiTiet(ID_qd, ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ThemMoi_QuyetDinhThanhLapLop(ByVal obj As QuyetDinhThanhLapLop) As Integer
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.ThemMoi_QuyetDinhThanhLapLop(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function CapNhat_QuyetDinhThanhLapLop(ByVal obj As QuyetDinhThanhLapLop) As Integer
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.CapNhat_QuyetDinhThanhLapLop(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the same QuyetDinhThanhLapLop object as ThemMoi_QuyetDinhThanhLapLop and
    ''' CapNhat_QuyetDinhThanhLapLop; which of its fields are used is up to the data-access method.
    ''' </summary>
    Public Function ThemMoi_QuyetDinhThanhLapLop_DanhSach(ByVal obj As QuyetDinhThanhLapLop) As Integer
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.ThemMoi_QuyetDinhThanhLapLop_DanhSach(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function Xoa_QuyetDinhThanhLapLop_DanhSach(ByVal ID_qd As Integer) As Integer
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.Xoa_QuyetDinhThanhLapLop_DanhSach(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' No check is made here on ID_qd, so zero or unknown IDs are passed through as given.
    ''' </summary>
    Public Function Xoa_QuyetDinhThanhLapLop(ByVal ID_qd As Integer) As Integer
        Try
            Dim objDa As New QuyetDinhThanhLapLop_DataAccess
            Return objDa.Xoa_QuyetDinhThanhLapLop(ID_qd)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
