' Routes proposal defence committee operations to BaoVeDeCuong_HoiDong_DataAccess without adding
' logic. Each call constructs the data access object, forwards its single argument, and either
' returns the result or rethrows the exception. The plain set offers insert, update, delete, load
' by committee id and load by student. The HoiDongKin set offers the same except load by committee
' id.
Imports TELVILIO.Objects
Imports TELVILIO.DataAccess
''' <summary>
''' Committee operations for proposal defences, in a plain set and a HoiDongKin set. Both share
''' TELVILIOBaoVeDeCuong_HoiDong and BaoVeDeCuong_HoiDong_DataAccess, with a new data access object
''' per call.
''' </summary>
Public Class BaoVeDeCuong_HoiDong_Bussines
    Public Function BaoVeDeCuong_HoiDong_Insert(obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDong_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_HoiDong_Update(obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDong_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' The integer is the committee record id, the same kind of key that the HoiDongKin delete
    ''' below takes.
    ''' </summary>
    Public Function BaoVeDeCuong_HoiDong_Delete(ID_y_tuong_hoi_dong_de_cuong As Integer) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDong_Delete(ID_y_tuong_hoi_dong_de_cuong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other loads in this class, this one is keyed by the integer committee id rather
    ''' than the student id. Callers therefore need the committee id before they can load.
    ''' </summary>
    Public Function BaoVeDeCuong_HoiDong_Load(ID_y_tuong_hoi_dong_de_cuong As Integer) As DataTable
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDong_Load(ID_y_tuong_hoi_dong_de_cuong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_HoiDong_Load_TheoSinhVien(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDong_Load_TheoSinhVien(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The HoiDongKin set begins here. It shares the object type and data access class with the
    ''' plain set but calls separate data-layer methods, so the method a caller calls decides the
    ''' set.
    ''' </summary>
    Public Function BaoVeDeCuong_HoiDongKin_Insert(obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDongKin_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_HoiDongKin_Update(obj As TELVILIOBaoVeDeCuong_HoiDong) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDongKin_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' This is the only load in the HoiDongKin set; this class has no HoiDongKin load by committee
    ''' id.
    ''' </summary>
    Public Function BaoVeDeCuong_HoiDongKin_Load_TheoSinhVien(ID_sv As String) As DataTable
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDongKin_Load_TheoSinhVien(ID_sv)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function BaoVeDeCuong_HoiDongKin_Delete(ID_y_tuong_hoi_dong_de_cuong As Integer) As Integer
        Try
            Dim objDA As New BaoVeDeCuong_HoiDong_DataAccess
            Return objDA.BaoVeDeCuong_HoiDongKin_Delete(ID_y_tuong_hoi_dong_de_cuong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
