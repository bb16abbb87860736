''' <summary>
''' Forwards a date check, the ChotTienDienNuoc action, a Thang/Nam load and a lock toggle to
''' ChotTienDienNuoc_DataAccess. Each method creates its own data-access object and returns its
''' result unchanged. Because no state links the calls, nothing here makes a caller run
''' CheckThoiGian before ChotTienDienNuoc.
''' </summary>
Public Class ChotTienDienNuoc_Bussines
    Public Function CheckThoiGian(Ngay_chot As DateTime) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.ChotTienDienNuoc_DataAccess
            Return da.CheckThoiGian(Ngay_chot)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function ChotTienDienNuoc(Ngay_chot As DateTime) As Boolean
        Try
            Dim da As New TELVILIO.DataAccess.ChotTienDienNuoc_DataAccess
            Return da.ChotTienDienNuoc(Ngay_chot)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Thang and Nam are not validated here, so any integers reach the data layer as given.
    ''' </summary>
    Public Function Load(Thang As Integer, Nam As Integer) As DataTable
        Try
            Dim da As New TELVILIO.DataAccess.ChotTienDienNuoc_DataAccess
            Return da.Load(Thang, Nam)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' One method serves both directions of Unlock_Lock, and the direction depends only on the
    ''' isLock value forwarded.
    ''' </summary>
    Public Function Unlock_Lock(Thang As Integer, Nam As Integer, isLock As Boolean) As Boolean
        Try
            Dim da As New TELVILIO.DataAccess.ChotTienDienNuoc_DataAccess
            Return da.Unlock_Lock(Thang, Nam, isLock)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
