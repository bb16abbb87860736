' Passes insert, update, delete and load requests straight to a new
' XetDuyetCoSo_DanhGia_DataAccess instance per call and returns its result untouched. The class
' keeps no fields, so calls need no particular order. Exceptions are caught and rethrown to the
' caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess

Imports TELVILIOConnect

Public Class XetDuyetCoSo_DanhGia_Bussines

    Public Function XetDuyetCoSo_DanhGia_Insert(ByVal obj As TELVILIO.Objects.TELVILIOXetDuyetCoSo_DanhGia) As Integer
        Try
            Dim dt As New XetDuyetCoSo_DanhGia_DataAccess
            Return dt.XetDuyetCoSo_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function XetDuyetCoSo_DanhGia_Update(ByVal obj As TELVILIO.Objects.TELVILIOXetDuyetCoSo_DanhGia) As Integer
        Try
            Dim dt As New XetDuyetCoSo_DanhGia_DataAccess
            Return dt.XetDuyetCoSo_DanhGia_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Deletion is by an integer record key, while loading takes a student string ID, so a loaded
    ''' row's key must be read from the table before deleting.
    ''' </summary>
    Public Function XetDuyetCoSo_DanhGia_Delete(ByVal Id_danh_gia_bao_ve_co_so As Integer) As Integer
        Try
            Dim dt As New XetDuyetCoSo_DanhGia_DataAccess
            Return dt.XetDuyetCoSo_DanhGia_Delete(Id_danh_gia_bao_ve_co_so)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The DataTable comes straight from the data layer; this method neither filters it nor checks
    ''' for empty results.
    ''' </summary>
    Public Function XetDuyetCoSo_DanhGia_Load(ByVal ID_sv As String) As DataTable
        Try
            Dim dt As New XetDuyetCoSo_DanhGia_DataAccess
            Return dt.XetDuyetCoSo_DanhGia_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
