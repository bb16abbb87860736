' Loads, adds, edits and removes DanhSachCuuSinhVien entries by handing each request to a new
' DanhSachCuuSinhVien_DataAccess, so the class keeps no state between calls. Every method returns
' the data layer's result as is.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class DanhSachCuuSinhVien_Bussines

    ''' <summary>
    ''' Has no Try block, so any failure from the data layer reaches the caller directly, just as it
    ''' does through the rethrowing methods below.
    ''' </summary>
    Public Function Load_DanhSachCuuSinhVien() As DataTable
        Dim objDataAccess As New DanhSachCuuSinhVien_DataAccess
        Return objDataAccess.Load_DanhSachCuuSinhVien()
    End Function
 
    Public Function Insert_DanhSachCuuSinhVien(ByVal obj As DanhSachCuuSinhVien) As Integer
        Try
            Dim objDataAccess As New DanhSachCuuSinhVien_DataAccess
            Return objDataAccess.Insert_DanhSachCuuSinhVien(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Update_DanhSachCuuSinhVien(ByVal obj As DanhSachCuuSinhVien) As Integer
        Try
            Dim objDataAccess As New DanhSachCuuSinhVien_DataAccess
            Return objDataAccess.Update_DanhSachCuuSinhVien(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Rows are removed by ID_ds only, without loading the entry first.
    ''' </summary>
    Public Function Delete_DanhSachCuuSinhVien(ByVal ID_ds As Integer) As Integer
        Try
            Dim objBussines As New DanhSachCuuSinhVien_DataAccess
            Return objBussines.Delete_DanhSachCuuSinhVien(ID_ds)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
