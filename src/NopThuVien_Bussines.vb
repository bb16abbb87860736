' Forwards insert, delete and two ID_lops lookups to a fresh NopThuVien_DataAccess for each call,
' and hands back its integer or DataTable result as is. Nothing is kept between calls, and any
' exception from the data layer is thrown again to the caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class NopThuVien_Bussines
    Public Function NopThuVien_Insert(ByVal obj As TELVILIONopThuVien) As Integer
        Try
            Dim dal As New NopThuVien_DataAccess
            Return dal.NopThuVien_Insert(obj)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    Public Function NopThuVien_Delete(ByVal ID As Integer) As Integer
        Try
            Dim dal As New NopThuVien_DataAccess
            Return dal.NopThuVien_Delete(ID)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' LoadExists and LoadNotExists take the same ID_lops string and differ only in which
    ''' data-access method they call.
    ''' </summary>
    Public Function NopThuVien_LoadExists(ByVal ID_lops As String) As DataTable
        Try
            Dim dal As New NopThuVien_DataAccess
            Return dal.NopThuVien_LoadExists(ID_lops)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    Public Function NopThuVien_LoadNotExists(ByVal ID_lops As String) As DataTable
        Try
            Dim dal As New NopThuVien_DataAccess
            Return dal.NopThuVien_LoadNotExists(ID_lops)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function




End Class
