' Passes committee records and student IDs straight to ChuyenDe1_HoiDong_DataAccess and returns
' its result unchanged, with no validation or transformation. Writes return the data-access
' Integer, loads return its DataTable, and the evaluation checks return its Boolean. Each Catch
' only rethrows, so any data-access exception goes on to the caller.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
''' <summary>
''' Serves two committee kinds. Both the ChuyenDe1 and the ChuyenDe3 methods go through
''' ChuyenDe1_HoiDong_DataAccess and take TELVILIOChuyenDe1_HoiDong. Every call creates its own
''' data-access object, so no state is kept between calls.
''' </summary>
Public Class ChuyenDe1_HoiDong_Bussines
    ''' <summary>
    ''' The returned Integer comes straight from the data-access insert. Nothing here checks or
    ''' interprets it, so its meaning is whatever that layer gives it.
    ''' </summary>
    Public Function ChuyenDe1_HoiDong_Insert(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDe1_HoiDong) As Integer
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe1_HoiDong_Insert(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Only the object is passed, so the data-access update must find the record to change from the
    ''' object's own fields.
    ''' </summary>
    Public Function ChuyenDe1_HoiDong_Update(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDe1_HoiDong) As Integer
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe1_HoiDong_Update(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Only the integer key is passed on, so this delete works by key alone.
    ''' </summary>
    Public Function ChuyenDe1_HoiDong_Delete(ByVal ID_chuyen_de_hoi_dong As Integer) As Integer
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe1_HoiDong_Delete(ID_chuyen_de_hoi_dong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Looks up by student ID string, not by committee key. An empty or unknown ID is passed on as
    ''' it is, and the result for it depends on the data-access load.
    ''' </summary>
    Public Function ChuyenDe1_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe1_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' The Boolean is taken whole from the data-access check and is not cached, so each call goes
    ''' back to that layer.
    ''' </summary>
    Public Function ChuyenDe1_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe1_HoiDong_CheckDanhGia(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' ChuyenDe3 records are passed as TELVILIOChuyenDe1_HoiDong. Which set is written depends only
    ''' on the data-access method chosen, not on the object type.
    ''' </summary>
    Public Function ChuyenDe3_HoiDong_Insert(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDe1_HoiDong) As Integer
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe3_HoiDong_Insert(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDe3_HoiDong_Update(ByVal obj As TELVILIO.Objects.TELVILIOChuyenDe1_HoiDong) As Integer
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe3_HoiDong_Update(obj)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    Public Function ChuyenDe3_HoiDong_Delete(ByVal ID_chuyen_de_hoi_dong As Integer) As Integer
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe3_HoiDong_Delete(ID_chuyen_de_hoi_dong)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Mirrors the ChuyenDe1 per-student load but calls the ChuyenDe3 data-access method.
    ''' </summary>
    Public Function ChuyenDe3_HoiDong_Load_TheoSinhVien(ByVal ID_sv As String) As DataTable
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe3_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function
    ''' <summary>
    ''' Mirrors ChuyenDe1_HoiDong_CheckDanhGia but calls the ChuyenDe3 data-access check. Callers
    ''' must pick the method that matches the committee kind.
    ''' </summary>
    Public Function ChuyenDe3_HoiDong_CheckDanhGia(ByVal ID_sv As String) As Boolean
        Try
            Dim cd1_da As New ChuyenDe1_HoiDong_DataAccess
            Return cd1_da.ChuyenDe3_HoiDong_CheckDanhGia(ID_sv)
        Catch exp As Exception
            Throw exp
        End Try
    End Function

End Class
