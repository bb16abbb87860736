' Passes school-level thesis defence committee operations through to
' BaoVeLuanAn_CapTruong_HoiDong_DataAccess. Each method creates its own data access object,
' forwards one argument and returns the result, rethrowing any exception. There is no shared state
' and no required call order.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class BaoVeLuanAn_CapTruong_HoiDong_Bussines
    Public Function BaoVeLuanAn_CapTruong_HoiDong_Insert(obj As TELVILIOBaoVeLuanAn_CapTruong_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_HoiDong_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_HoiDong_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeLuanAn_CapTruong_HoiDong_Update(obj As TELVILIOBaoVeLuanAn_CapTruong_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_HoiDong_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_HoiDong_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Removes a record by the integer committee record id, while the loads and the check below
    ''' take the student id string.
    ''' </summary>
    Public Function BaoVeLuanAn_CapTruong_HoiDong_Delete(ID_hoi_dong_bao_ve_truong As Integer) As Integer
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_HoiDong_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_HoiDong_Delete(ID_hoi_dong_bao_ve_truong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeLuanAn_CapTruong_HoiDong_Load_TheoSinhVien(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_HoiDong_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Although its name lacks HoiDong, this goes through the same committee data access class. It
    ''' differs from Load_TheoSinhVien above only in which data-layer method it calls.
    ''' </summary>
    Public Function BaoVeLuanAn_CapTruong_Load(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_HoiDong_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns the data layer's Boolean for the given student id unchanged.
    ''' </summary>
    Public Function BaoVeLuanAn_CapTruong_CheckDanhGia(ID_sv As String) As Boolean
        Try
            Dim objDA As New BaoVeLuanAn_CapTruong_HoiDong_DataAccess
            Return objDA.BaoVeLuanAn_CapTruong_CheckDanhGia(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
