' Forwards school-level thesis defence evaluation operations to
' BaoVeLuanAn_CapTruong_DanhGia_DataAccess, using a new data access object for each call. Results
' come back unchanged and exceptions are rethrown.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class BaoVeLuanAn_CapTruong_DanhGia_Bussines
    Public Function BaoVeLuanAn_CapTruong_DanhGia_Insert(obj As TELVILIOBaoVeLuanAn_CapTruong_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_DanhGia_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeLuanAn_CapTruong_DanhGia_Update(obj As TELVILIOBaoVeLuanAn_CapTruong_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_DanhGia_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_DanhGia_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Delete is keyed by the integer evaluation id, while the load below takes the student id
    ''' string, so deleting needs the evaluation id rather than the student id.
    ''' </summary>
    Public Function BaoVeLuanAn_CapTruong_DanhGia_Delete(ID_hoi_dong_danh_gia_truong As Integer) As Integer
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_DanhGia_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_DanhGia_Delete(ID_hoi_dong_danh_gia_truong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the DataTable from the data layer as it is; this class does not filter or reshape
    ''' it.
    ''' </summary>
    Public Function BaoVeLuanAn_CapTruong_DanhGia_Load(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_DanhGia_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_DanhGia_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    
End Class
