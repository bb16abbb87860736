''' <summary>
''' Sends insert, update, delete and load of TELVILIOXacMinhVanBang records through
''' XacMinhVanBang_DataAccess, using a new instance per call. The data layer's return value or
''' exception is passed back untouched. Insert and update take the whole object, while delete needs
''' only ID_van_bang.
''' </summary>
Public Class XacMinhVanBang_Bussines
    Public Function XacMinhVanBang_Insert(obj As TELVILIO.Objects.TELVILIOXacMinhVanBang) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.XacMinhVanBang_DataAccess
            Return da.XacMinhVanBang_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function XacMinhVanBang_Update(obj As TELVILIO.Objects.TELVILIOXacMinhVanBang) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.XacMinhVanBang_DataAccess
            Return da.XacMinhVanBang_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function XacMinhVanBang_Delete(ID_van_bang As Integer) As Integer
        Try
            Dim da As New TELVILIO.DataAccess.XacMinhVanBang_DataAccess
            Return da.XacMinhVanBang_Delete(ID_van_bang)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Loading is filtered by the ID_lops string, not by ID_van_bang, and that string is forwarded
    ''' unparsed.
    ''' </summary>
    Public Function XacMinhVanBang_Load(ID_lops As String) As DataTable
        Try
            Dim da As New TELVILIO.DataAccess.XacMinhVanBang_DataAccess
            Return da.XacMinhVanBang_Load(ID_lops)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
