' Forwards committee record operations for BaoVeCoSo_HoiDong to BaoVeCoSo_HoiDong_DataAccess. Each
' call uses a new data access object, so no state is kept between calls. Insert and update take a
' TELVILIOBaoVeCoSo_HoiDong and delete takes the integer committee id. The two loads and the check
' take a student id string, and results and exceptions reach the caller as the data layer produces
' them.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class BaoVeCoSo_HoiDong_Bussines
    Public Function BaoVeCoSo_HoiDong_Insert(obj As TELVILIOBaoVeCoSo_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeCoSo_HoiDong_DataAccess
            Return objDA.BaoVeCoSo_HoiDong_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeCoSo_HoiDong_Update(obj As TELVILIOBaoVeCoSo_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeCoSo_HoiDong_DataAccess
            Return objDA.BaoVeCoSo_HoiDong_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeCoSo_HoiDong_Delete(Id_hoi_dong_bao_ve_co_so As Integer) As Integer
        Try
            Dim objDA As New BaoVeCoSo_HoiDong_DataAccess
            Return objDA.BaoVeCoSo_HoiDong_Delete(Id_hoi_dong_bao_ve_co_so)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeCoSo_HoiDong_Load(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeCoSo_HoiDong_DataAccess
            Return objDA.BaoVeCoSo_HoiDong_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the same student id as BaoVeCoSo_HoiDong_Load but calls a separate data-layer method,
    ''' so the two can return different tables.
    ''' </summary>
    Public Function BaoVeCoSo_HoiDong_Load_TheoSinhVien(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeCoSo_HoiDong_DataAccess
            Return objDA.BaoVeCoSo_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The Boolean comes from the data layer as it is, with no extra condition applied here.
    ''' </summary>
    Public Function BaoVeCoSo_HoiDong_CheckDanhGia(ID_sv As String) As Boolean
        Try
            Dim objDA As New BaoVeCoSo_HoiDong_DataAccess
            Return objDA.BaoVeCoSo_HoiDong_CheckDanhGia(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
