' Forwards each operation for the second committee kind to a ChuyenDe2_HoiDong_DataAccess that is
' created anew on each call, so no state is held between calls. Results come back unchanged and
' each Catch only rethrows. All validation and error handling is left to the data-access layer and
' the caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
Public Class ChuyenDe2_HoiDong_Bussines
    Public Function ChuyenDe2_HoiDong_Insert(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDe2_HoiDong) As Integer
        Try
            Dim cd2_da As New ChuyenDe2_HoiDong_DataAccess
            Return cd2_da.ChuyenDe2_HoiDong_Insert(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDe2_HoiDong_Update(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDe2_HoiDong) As Integer
        Try
            Dim cd2_da As New ChuyenDe2_HoiDong_DataAccess
            Return cd2_da.ChuyenDe2_HoiDong_Update(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDe2_HoiDong_Delete(ByVal ID_chuyen_de_hoi_dong As Integer) As Integer
        Try
            Dim cd2_da As New ChuyenDe2_HoiDong_DataAccess
            Return cd2_da.ChuyenDe2_HoiDong_Delete(ID_chuyen_de_hoi_dong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Keyed by the student ID string. The DataTable is returned just as the data-access call gave
    ''' it.
    ''' </summary>
    Public Function ChuyenDe2_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
        Try
            Dim cd2_da As New ChuyenDe2_HoiDong_DataAccess
            Return cd2_da.ChuyenDe2_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Each call asks the data-access layer again, since the Boolean is not cached here.
    ''' </summary>
    Public Function ChuyenDe2_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
        Try
            Dim cd2_da As New ChuyenDe2_HoiDong_DataAccess
            Return cd2_da.ChuyenDe2_HoiDong_CheckDanhGia(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
End Class
