' Passes seminar records to HoiThao_DataAccess, creating one per call, and returns its Integer or
' DataTable unchanged. Every Catch only rethrows.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class HoiThao_Bussines
    Public Function HoiThao_Insert(ByVal obj As TELVILIO.Objects.TELVILIOHoiThao) As Integer
        Try
            Dim ht As New HoiThao_DataAccess
            Return ht.HoiThao_Insert(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function HoiThao_Update(ByVal obj As TELVILIO.Objects.TELVILIOHoiThao) As Integer
        Try
            Dim ht As New HoiThao_DataAccess
            Return ht.HoiThao_Update(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Deletion uses the integer seminar key, while loading below uses the student ID string, so
    ''' callers need both identifiers.
    ''' </summary>
    Public Function HoiThao_Delete(ByVal ID_hoi_thao As Integer) As Integer
        Try
            Dim ht As New HoiThao_DataAccess
            Return ht.HoiThao_Delete(ID_hoi_thao)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Load takes a student ID rather than a seminar key, and the data-access DataTable is returned
    ''' as it is.
    ''' </summary>
    Public Function HoiThao_Load(ByVal ID_sv As String) As DataTable
        Try
            Dim ht As New HoiThao_DataAccess
            Return ht.HoiThao_Load(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
End Class
