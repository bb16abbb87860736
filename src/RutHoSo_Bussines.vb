' Forwards queries, inserts and deletes of RutHoSo list entries to RutHoSo_DataAccess, creating a
' new data-access object for each call and rethrowing any exception it raises.
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class RutHoSo_Bussines
    Public Function DanhSachRutHoSo(ByVal Nam_hoc As String) As DataTable
        Try
            Dim obj As New RutHoSo_DataAccess
            ' Calls DanhDachRutHoSo, whose name is spelled differently from this method, and
            ' passes Nam_hoc through unchanged.
            Return obj.DanhDachRutHoSo(Nam_hoc)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachRutHoSo_Load_ThongTin(ByVal ID_sv As String) As DataTable
        Try
            Dim obj As New RutHoSo_DataAccess
            Return obj.DanhDachRutHoSo_Load_ThongTin(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Insert and delete both return a DataTable from the data-access layer rather than a count.
    ''' </summary>
    Public Function DanhSachRutHoSo_Insert(ByVal obj As TELVILIODanhSachRutHoSo) As DataTable
        Try
            Dim d As New RutHoSo_DataAccess
            Return d.DanhSachRutHoSo_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' ID_sv is an Integer here but a String in DanhSachRutHoSo_Load_ThongTin; each is forwarded as
    ''' given.
    ''' </summary>
    Public Function DanhSachRutHoSo_Delete(ByVal ID_sv As Integer) As DataTable
        Try
            Dim d As New RutHoSo_DataAccess
            Return d.DanhSachRutHoSo_Delete(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
