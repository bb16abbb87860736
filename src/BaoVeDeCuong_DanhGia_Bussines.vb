' Each method creates its own BaoVeDeCuong_DanhGia_DataAccess, calls the matching data method with
' its argument and hands back the result unchanged. No validation, caching or state lives here, so
' callers may use the methods in any order. Any exception from the data layer is rethrown to them.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
''' <summary>
''' Holds two parallel sets of operations, the plain DanhGia set and the HoiDongKin set. Both use
''' the TELVILIOBaoVeDeCuong_DanhGia object and the same data access class, but each set calls its
''' own data-layer methods.
''' </summary>
Public Class BaoVeDeCuong_DanhGia_Bussines
    ''' <summary>
    ''' Insert and update both take the full evaluation object, and the data layer decides which of
    ''' its fields it reads.
    ''' </summary>
    Public Function BaoVeDeCuong_DanhGia_Insert(obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_DanhGia_Update(obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The integer id is the evaluation record's own key, unlike the loads and checks, which take a
    ''' student id string.
    ''' </summary>
    Public Function BaoVeDeCuong_DanhGia_Delete(ID_hoi_dong_danh_gia_de_cuong As Integer) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_Delete(ID_hoi_dong_danh_gia_de_cuong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_DanhGia_Load(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Belongs to the plain set despite the HoiDong in its name. Its HoiDongKin counterpart,
    ''' BaoVeDeCuong_DanhGia_HoiDongKin_CheckDanhGia, is at the end of the class.
    ''' </summary>
    Public Function BaoVeDeCuong_DanhGia_HoiDong_CheckDanhGia(ID_sv As String) As Boolean
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_HoiDong_CheckDanhGia(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Start of the HoiDongKin set, which takes the same argument types as the plain load, insert,
    ''' update, delete and check. Each method here routes to a HoiDongKin data method, so calling
    ''' the wrong set reaches a different data-layer method and raises no error in this class.
    ''' </summary>
    Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Load(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_HoiDongKin_Load(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Insert(obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_HoiDongKin_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Update(obj As TELVILIOBaoVeDeCuong_DanhGia) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_HoiDongKin_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Takes the same kind of integer evaluation id as the plain delete; nothing here checks which
    ''' set the id came from.
    ''' </summary>
    Public Function BaoVeDeCuong_DanhGia_HoiDongKin_Delete(ID_hoi_dong_danh_gia_de_cuong As Integer) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_HoiDongKin_Delete(ID_hoi_dong_danh_gia_de_cuong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_DanhGia_HoiDongKin_CheckDanhGia(ID_sv As String) As Boolean
        Try
            Dim objDA As New BaoVeDeCuong_DanhGia_DataAccess
            Return objDA.BaoVeDeCuong_DanhGia_HoiDongKin_CheckDanhGia(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
