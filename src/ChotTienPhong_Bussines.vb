''' <summary>
''' Forwards Load, CheckThoiGian, ChotTienPhong and Unlock_Lock to ChotTienPhong_DataAccess, keyed
''' by Hoc_ky and Nam_hoc, with an ID_svs string on all but Load. Every method builds a fresh
''' data-access object and returns its result unchanged. Any order between the check and the main
''' action must be kept by the caller.
''' </summary>
Public Class ChotTienPhong_Bussines
    Public Function Load(Hoc_ky As Integer, Nam_hoc As String) As DataTable
        Try
            Dim da As New TELVILIO.DataAccess.ChotTienPhong_DataAccess
            Return da.Load(Hoc_ky, Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' When ID_svs is omitted, its default is forwarded as it is. This layer does not interpret it.
    ''' </summary>
    Public Function CheckThoiGian(Hoc_ky As Integer, Nam_hoc As String, Optional ID_svs As String = "") As Integer
        Try
            Dim da As New TELVILIO.DataAccess.ChotTienPhong_DataAccess
            Return da.CheckThoiGian(Hoc_ky, Nam_hoc, ID_svs)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Tu_ngay_thu may be Nothing and is passed on unchanged, while Ngay_chot must always be
    ''' supplied.
    ''' </summary>
    Public Function ChotTienPhong(Tu_ngay_thu As Nullable(Of DateTime), Ngay_chot As DateTime, Hoc_ky As Integer, Nam_hoc As String, Optional ID_svs As String = "") As Integer
        Try
            ' Both the inner and the outer handler rethrow, so an exception leaves the method
            ' exactly as it would with a single handler.
            Try
                Dim da As New TELVILIO.DataAccess.ChotTienPhong_DataAccess
                Return da.ChotTienPhong(Tu_ngay_thu, Ngay_chot, Hoc_ky, Nam_hoc, ID_svs)
            Catch ex As Exception
                Throw ex
            End Try
        Catch ex As Exception

            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Unlike in CheckThoiGian and ChotTienPhong, ID_svs is required here.
    ''' </summary>
    Public Function Unlock_Lock(Hoc_ky As Integer, Nam_hoc As String, ID_svs As String, isLock As Boolean) As Integer
        Try
            Try
                Dim da As New TELVILIO.DataAccess.ChotTienPhong_DataAccess
                Return da.Unlock_Lock(Hoc_ky, Nam_hoc, ID_svs, isLock)
            Catch ex As Exception
                Throw ex
            End Try
        Catch ex As Exception

            Throw ex
        End Try
    End Function
End Class
