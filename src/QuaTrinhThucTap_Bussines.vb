' Forwards internship-record inserts, checks and updates to QuaTrinhThucTap_DataAccess. Each call
' creates a fresh data-access object, and no state is kept between calls.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects

Public Class QuaTrinhThucTap_Bussines

    Sub New()

    End Sub

    Public Function ThemMoi_QuaTrinhThucTap(obj As TELVILIO.Objects.QuaTrinhThucTap) As Integer
        Try
            Dim dao = New DataAccess.QuaTrinhThucTap_DataAccess()
            Return dao.ThemMoi_QuaTrinhThucTap(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the data layer's integer unchanged; what each value means is decided there.
    ''' </summary>
    Public Function Check_QuaTrinhThucTap(obj As TELVILIO.Objects.QuaTrinhThucTap) As Integer
        Try
            Dim dao = New DataAccess.QuaTrinhThucTap_DataAccess()
            Return dao.Check_QuaTrinhThucTap(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

    Public Function Update_QuaTrinhThucTap(obj As TELVILIO.Objects.QuaTrinhThucTap) As Integer
        Try
            Dim dao = New DataAccess.QuaTrinhThucTap_DataAccess()
            Return dao.Update_QuaTrinhThucTap(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

End Class
