' Relays ThamDinhLuanAn records to ThamDinhLuanAn_DataAccess, creating a new instance per call and
' returning its Integer or DataTable unchanged. Each Catch only rethrows, so errors go straight to
' the caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class ThamDinhLuanAn_Bussines
    Public Function ThamDinhLuanAn_Insert(ByVal obj As TELVILIO.Objects.TELVILIOThamDinhLuanAn) As Integer
        Try
            Dim td As New ThamDinhLuanAn_DataAccess
            Return td.ThamDinhLuanAn_Insert(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ThamDinhLuanAn_Update(ByVal obj As TELVILIO.Objects.TELVILIOThamDinhLuanAn) As Integer
        Try
            Dim td As New ThamDinhLuanAn_DataAccess
            Return td.ThamDinhLuanAn_Update(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Deletes by the integer ID_tham_dinh, while the load below selects by student ID string.
    ''' </summary>
    Public Function ThamDinhLuanAn_Delete(ByVal ID_tham_dinh As Integer) As Integer
        Try
            Dim td As New ThamDinhLuanAn_DataAccess
            Return td.ThamDinhLuanAn_Delete(ID_tham_dinh)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Returns the data-access DataTable for the given student as it was received. The ID is passed
    ''' on without checks.
    ''' </summary>
    Public Function ThamDinhLuanAn_Load(ByVal ID_sv As String) As DataTable
        Try
            Dim td As New ThamDinhLuanAn_DataAccess
            Return td.ThamDinhLuanAn_Load(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

End Class
