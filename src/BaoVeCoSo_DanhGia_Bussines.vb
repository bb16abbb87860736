' Passes insert, update, delete and load requests for BaoVeCoSo_DanhGia records straight through
' to BaoVeCoSo_DanhGia_DataAccess and adds no checks of its own. Each method builds a new data
' access object, forwards its argument and returns the data layer's result unchanged. Any
' exception is rethrown to the caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class BaoVeCoSo_DanhGia_Bussines
    Public Function BaoVeCoSo_DanhGia_Insert(obj As TELVILIOBaoVeCoSo_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeCoSo_DanhGia_DataAccess
            Return objDA.BaoVeCoSo_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeCoSo_DanhGia_Update(obj As TELVILIOBaoVeCoSo_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeCoSo_DanhGia_DataAccess
            Return objDA.BaoVeCoSo_DanhGia_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Deletion is keyed by the integer evaluation id, whereas the load below is keyed by the
    ''' student id string.
    ''' </summary>
    Public Function BaoVeCoSo_DanhGia_Delete(Id_danh_gia_bao_ve_co_so As Integer) As Integer
        Try
            Dim objDA As New BaoVeCoSo_DanhGia_DataAccess
            Return objDA.BaoVeCoSo_DanhGia_Delete(Id_danh_gia_bao_ve_co_so)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeCoSo_DanhGia_Load(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeCoSo_DanhGia_DataAccess
            Return objDA.BaoVeCoSo_DanhGia_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
