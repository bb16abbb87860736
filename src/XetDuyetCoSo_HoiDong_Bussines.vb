' Routes each request to a new XetDuyetCoSo_HoiDong_DataAccess instance made inside the call,
' returning that method's result unchanged. No fields are kept, so calls share no state and need
' no fixed order. Any exception is caught and rethrown, so failures reach the caller rather than
' being turned into a default value.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Imports TELVILIOConnect

Public Class XetDuyetCoSo_HoiDong_Bussines

    Public Function XetDuyetCoSo_HoiDong_Insert(ByVal obj As TELVILIO.Objects.TELVILIOXetDuyetCoSo_HoiDong) As Integer
        Try
            Dim dt As New XetDuyetCoSo_HoiDong_DataAccess
            Return dt.XetDuyetCoSo_HoiDong_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function XetDuyetCoSo_HoiDong_Update(ByVal obj As TELVILIO.Objects.TELVILIOXetDuyetCoSo_HoiDong) As Integer
        Try
            Dim dt As New XetDuyetCoSo_HoiDong_DataAccess
            Return dt.XetDuyetCoSo_HoiDong_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Like the other deletes, this takes an integer key, not the student string ID the loads use.
    ''' </summary>
    Public Function XetDuyetCoSo_HoiDong_Delete(ByVal Id_hoi_dong_bao_ve_co_so As Integer) As Integer
        Try
            Dim dt As New XetDuyetCoSo_HoiDong_DataAccess
            Return dt.XetDuyetCoSo_HoiDong_Delete(Id_hoi_dong_bao_ve_co_so)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function XetDuyetCoSo_HoiDong_Load(ByVal ID_sv As String) As DataTable
        Try
            Dim dt As New XetDuyetCoSo_HoiDong_DataAccess
            Return dt.XetDuyetCoSo_HoiDong_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the same String argument as XetDuyetCoSo_HoiDong_Load but calls a different data
    ''' method, so the two do not return the same table.
    ''' </summary>
    Public Function XetDuyetCoSo_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
        Try
            Dim dt As New XetDuyetCoSo_HoiDong_DataAccess
            Return dt.XetDuyetCoSo_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' On a data-layer failure this does not return False; the exception is rethrown. Callers must
    ''' therefore handle errors separately from a False answer.
    ''' </summary>
    Public Function XetDuyetCoSo_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
        Try
            Dim dt As New XetDuyetCoSo_HoiDong_DataAccess
            Return dt.XetDuyetCoSo_HoiDong_CheckDanhGia(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
