' Passes create, update, delete and load requests for TELVILIODanhSachHoiDongDeCuong records and
' their ChiTiet detail rows straight to DanhSachHoiDongDeCuong_DataAccess and returns its result
' unchanged. Each method builds its own data access object, makes one call with the same arguments
' and rethrows any exception. The class therefore holds no state and enforces no order between
' header and detail calls. Writes return an Integer, loads return a DataTable, and the detail
' update also returns a DataTable.
Imports System.Data
Imports System.Data.SqlClient
Imports TELVILIO.DataAccess
Imports TELVILIO.Objects
Public Class DanhSachHoiDongDeCuong_Bussines

    Public Function DanhSachHoiDongDeCuong_Insert(obj As TELVILIODanhSachHoiDongDeCuong) As Integer
        Try
            ' A new data access object is made on every call, so nothing is shared between calls
            ' and the methods can be used in any order from any instance.
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuong_Insert(obj)
        Catch ex As Exception
            ' Rethrows the same exception object; there is no recovery here, so any failure from
            ' the data access call reaches the caller.
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongDeCuong_Update(obj As TELVILIODanhSachHoiDongDeCuong) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuong_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongDeCuong_Delete(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuong_Delete(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongDeCuong_Load(ID_hoi_dong As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuong_Load(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Lan comes before ID_lops and is forwarded in that order; DanhSachHoiDong_Bussines takes
    ''' ID_lops first, so check argument order when switching classes.
    ''' </summary>
    Public Function DanhSachHoiDongDeCuong_LoadByID_lops(Lan As Integer, ID_lops As String) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuong_LoadByID_lops(Lan, ID_lops)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function DanhSachHoiDongDeCuongChiTiet_Insert(obj As TELVILIODanhSachHoiDongDeCuong) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuongChiTiet_Insert(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Keyed by the same ID_hoi_dong integer the header methods use, not by a detail object.
    ''' </summary>
    Public Function DanhSachHoiDongDeCuongChiTiet_Delete(ID_hoi_dong As Integer) As Integer
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuongChiTiet_Delete(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Public Function DanhSachHoiDongDeCuongChiTiet_Load(ID_hoi_dong As Integer) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuongChiTiet_Load(ID_hoi_dong)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataTable instead of an Integer, passed through exactly as the data access method
    ''' gives it.
    ''' </summary>
    Public Function DanhSachHoiDongDeCuongChiTiet_Update(obj As TELVILIODanhSachHoiDongDeCuong) As DataTable
        Try
            Dim dtAccess As New DanhSachHoiDongDeCuong_DataAccess
            Return dtAccess.DanhSachHoiDongDeCuongChiTiet_Update(obj)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
